' Fills one table named AccVoucherDetail with voucher detail lines joined to their voucher header,
' department name and item name. The rows are filtered by voucher ID, voucher date, optional
' voucher type and department range, and ordered by voucher ID. Callers set the write-only
' properties first, and CreateDataSet then reads those fields once to build and run a single SQL
' batch. When WithCash is set, the batch first builds a temporary table that adds a mirrored
' counter-line for each non-transfer detail line. The report then reads from that table instead of
' the base one.
Imports System
Imports System.Data.SqlClient
Imports System.Text

Public Class PRT100
    Inherits DataObject

#Region " 類別變數宣告 "
    Private mStrBegID As String = ""                '起值
    ''' <summary>
    ''' End bounds get Chr(255) appended by their setters, so an end value such as "A05" still
    ''' admits longer IDs like "A0512", whose extra characters sort lower. The default leaves the
    ''' upper side open.
    ''' </summary>
    Private mStrEndID As String = Chr(255)              '迄值
    Private mStrBegNo As String = ""                '起值
    Private mStrEndNo As String = Chr(255)              '迄值
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"
    Private mStrType As String = ""
    Private boolWithCash As Boolean = False
#End Region

#Region "屬性設定"
    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property BegNo() As String
        Set(ByVal Value As String)
            mStrBegNo = Value
        End Set
    End Property

    Public WriteOnly Property EndNo() As String
        Set(ByVal Value As String)
            mStrEndNo = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property BegDate() As String
        Set(ByVal Value As String)
            ' An empty or unparseable date falls back to the default bound, so that side of the
            ' date range stays open instead of failing the query.
            mstrBegDate = CStr(IIf(IsDate(Value), Value, "1911/1/1"))
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property EndDate() As String
        Set(ByVal Value As String)
            mstrEndDate = CStr(IIf(IsDate(Value), Value, "9999/12/31"))
            mstrEndDate = Format(mstrEndDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property Type() As String
        Set(ByVal Value As String)
            mStrType = Value
        End Set
    End Property

    Public WriteOnly Property WithCash() As Boolean
        Set(ByVal Value As Boolean)
            boolWithCash = Value
        End Set
    End Property
#End Region

    Public Function CreateDataSet() As DataSet
        Dim ds As New DataSet
        Dim sda As SqlDataAdapter
        Dim sb As New StringBuilder
        Dim tableName As String

        Try
            sb.Remove(0, sb.Length)
            tableName = "AccVoucherDetail"

            ' #TB holds the detail lines of vouchers whose type is not 3, the type the CASE labels
            ' 轉帳. #TA holds every detail line plus, for each #TB line, a copy booked to the item
            ' ID stored under acc1111 in SetParameter, with debit and credit swapped. Example: a
            ' line with DAmount 100 and CAmount 0 adds a row with DAmount 0 and CAmount 100 on
            ' that item. UNION drops exact duplicate rows.
            If boolWithCash Then
                sb.Append(" Select a.*  into #TB from AccVoucherDetail a left join AccVoucher b on a.VoucherID=b.VoucherID Where b.VoucherType<>3 " + vbCrLf)
                sb.Append(" Select * into #TA from ( Select * from AccVoucherDetail union Select VoucherID,SEQ,(SELECT ParValue FROM SetParameter WHERE ParName = 'acc1111') as ItemID,DepNo,Notes,CAmount as DAmount,DAmount as CAmount,Number from #TB ) a " + vbCrLf)
                tableName = "#TA"
            End If

            sb.Append("SELECT VoucherDate,VoucherType,a.*,ItemChineseName,DepName,")
            sb.Append("Type = case VoucherType ")
            sb.Append("  when '1' then '現收' ")
            sb.Append("  when '2' then '現支' ")
            sb.Append("  when '3' then '轉帳' end ")
            sb.AppendFormat(" FROM {0} as a ", tableName)
            sb.Append(" INNER JOIN AccVoucher ON AccVoucher.VoucherID = a.VoucherID ")
            sb.Append(" LEFT  OUTER JOIN Department ON a.DepNo = Department.DepNo ")
            sb.Append(" LEFT  OUTER JOIN AccItem ON a.ItemID = AccItem.ItemID")
            sb.Append(" WHERE AccVoucher.VoucherID >= @BegID And AccVoucher.VoucherID <= @EndID")
            sb.Append(" AND VoucherDate >= @BegDate And VoucherDate <= @EndDate")
            ' A blank type adds no filter; @Type is still bound below but the SQL does not
            ' reference it.
            If mStrType <> "" Then sb.Append(" AND VoucherType = @Type ")
            ' Rows with a NULL DepNo fail both comparisons and are left out.
            sb.Append(" AND a.DepNo >= @BegDepNo And a.DepNo <= @EndDepNo ")
            sb.Append(" Order By AccVoucher.VoucherID")

            sda = New SqlDataAdapter(sb.ToString, ConnectionString)

            With sda.SelectCommand.Parameters
                .Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
                .Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
                .Add("@BegDate", SqlDbType.DateTime, 8).Value = mstrBegDate
                .Add("@EndDate", SqlDbType.DateTime, 8).Value = mstrEndDate
                .Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo
                .Add("@Type", SqlDbType.VarChar, 1).Value = mStrType
            End With

            ' SELECT INTO returns no rows to the caller, so the final SELECT fills this table even
            ' when it reads from #TA.
            sda.Fill(ds, "AccVoucherDetail")
        Catch ex As Exception
            ' On any error the message is shown and the DataSet is still returned, possibly empty.
            System.Windows.Forms.MessageBox.Show(ex.Message, "訊息", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try

        Return ds
    End Function

End Class
