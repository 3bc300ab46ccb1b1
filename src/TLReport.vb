Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports AuthKeyGenerator.Generating
''' <summary>
''' Checks purchase or delivery documents in a date range and collects one TL200 row for each faulty
''' document. The rows go into the myDataset field, which is returned to the caller and reused by
''' the next run.
''' </summary>
Public Class TLReport
    Inherits DataObject

#Region "  ­Ü¼Æ  "
    Dim objUtility As New Utility
    'Designer
    Dim myDataset As New dsChck
    Private _strCheckTable As String = ""
    ''' <summary>
    ''' The defaults give a wide range when no valid date is set. Both lie inside the SmallDateTime
    ''' range the parameters use.
    ''' </summary>
    Private _strBegDate As String = "1911/1/1"
    Private _strEndDate As String = "2070/1/1"

#End Region

#Region "  Property Procedures  "

    Public Property CheckTable() As String
        Get
            Return _strCheckTable
        End Get
        Set(ByVal Value As String)
            _strCheckTable = Value
        End Set
    End Property

    Public Property BegDate() As String
        Get
            Return _strBegDate
        End Get
        Set(ByVal Value As String)
            ' A value that is not a date resets the bound instead of being stored: BegDate = 'abc'
            ' leaves '1911/1/1'. A valid value is kept as typed and converted when the command
            ' runs.
            _strBegDate = IIf(IsDate(Value), Value, "1911/1/1").ToString
        End Set
    End Property

    Public Property EndDate() As String
        Get
            Return _strEndDate
        End Get
        Set(ByVal Value As String)
            _strEndDate = IIf(IsDate(Value), Value, "2070/1/1").ToString
        End Set
    End Property

#End Region

#Region "Method"
    Public Function CreateDataset() As DataSet
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand
        Dim myDataAdapter As New SqlClient.SqlDataAdapter(myCommand)
        Dim objTmp As New DataSet
        Dim myDataView As New DataView

        ' Each run lists only its own rows.
        myDataset.Tables("TL200").Clear()
        Try
            With myCommand
                .Connection = myConnection
                myConnection.Open()
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@BegDate", SqlDbType.SmallDateTime).Value = _strBegDate
                .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = _strEndDate

                ' CheckTable picks the procedure. Only the first two kinds set a CommandText and
                ' produce rows; the other two, like any unknown name, run nothing and return the
                ' emptied TL200 table.
                Select Case _strCheckTable
                    Case "進貨單"
                        .CommandText = "sp_CheckPurchase"
                        myDataAdapter.Fill(objTmp)
                        myDataView = objTmp.Tables(0).DefaultView
                        ' Sorting by document ID makes the TL200 rows come out in ID order.
                        myDataView.Sort = "PurchaseID"
                        CheckPurchase(myDataView)
                    Case "銷貨單"
                        .CommandText = "sp_CheckDelivery"
                        myDataAdapter.Fill(objTmp)
                        myDataView = objTmp.Tables(0).DefaultView
                        myDataView.Sort = "DeliveryID"
                        CheckDelivery(myDataView)
                    Case "付款沖帳單"
                    Case "收款沖帳單"
                End Select
            End With
        Finally
            myConnection.Close()
        End Try
        Return myDataset

    End Function

    Private Sub CheckPurchase(ByVal dv As DataView)
        Dim rowTL As DataRow

        Dim strWrong As New System.Text.StringBuilder
        Dim decTotalAmt As Decimal
        Dim decTax As Decimal
        Dim decAmt As Decimal
        For index As Integer = 0 To dv.Count - 1

            decTotalAmt = 0
            decTax = 0
            decAmt = 0
            strWrong.Remove(0, strWrong.Length)

            decTotalAmt = CDec(dv(index)("SubTotal"))
            decTax = CDec(dv(index)("ValueAddTax"))
            decAmt = CDec(dv(index)("Amount"))

            ' A non-empty ErrorReason from the procedure is used alone and skips the other checks.
            ' Otherwise checks run only for PurchaseProperty '1'; other kinds are reported only
            ' through ErrorReason.
            If Not IsDBNull(dv(index)("ErrorReason")) AndAlso CStr(dv(index)("ErrorReason")) <> "" Then
                strWrong.Append(CStr(dv(index)("ErrorReason")))
            ElseIf (CStr(dv(index)("PurchaseProperty")) = "1") Then
                If IsDBNull(dv(index)("SupplierID")) OrElse CStr(dv(index)("SupplierID")) = "" Then
                    strWrong.Append("廠商代號未輸入。")
                End If
                If IsDBNull(dv(index)("InvoiceNo")) OrElse CStr(dv(index)("InvoiceNo")) = "" Then
                    strWrong.Append("發票號碼未輸入。")
                End If
                ' Example with TaxType '1' and SubTotal 1000: ValueAddTax must be 50, Amount 1050
                ' and DetailAmount 1000. Each mismatch appends its own message, so one document
                ' can list several. A zero SubTotal reports only the missing amount.
                If decTotalAmt <> 0 Then
                    If Not IsDBNull(dv(index)("TaxType")) AndAlso CStr(dv(index)("TaxType")) = "1" Then
                        ' The product is a Double, because 0.05 is a Double literal, and is
                        ' converted back to Decimal before rounding.
                        If decTax <> objUtility.RoundValue(CDec(decTotalAmt * 0.05), 0) Then
                            strWrong.Append("稅額 <> 5%  。")
                        End If
                    End If
                    If decAmt <> decTotalAmt + decTax Then
                        strWrong.Append("總計<>金額 + 稅額。")
                    End If
                    If decTotalAmt <> CDec(dv(index)("DetailAmount")) Then
                        strWrong.Append("單頭總銷售額<>單據明細金額加總。")
                    End If
                Else
                    strWrong.Append("無進貨金額。")
                End If
            End If

            If strWrong.ToString <> "" Then
                ' NewRow comes from TL200, but the row is added to Tables(0), so TL200 has to be
                ' the first table of dsChck.
                rowTL = myDataset.Tables("TL200").NewRow
                rowTL("ID") = dv(index)("PurchaseID")
                rowTL("Date") = dv(index)("PurchaseDate")
                rowTL("ErrorReason") = strWrong.ToString
                ' PurchaseProperty '1' gets the purchase label; any other value gets the
                ' stock-count label.
                rowTL("TableName") = IIf(dv(index)("PurchaseProperty").ToString = "1", "進貨", "盤點")
                myDataset.Tables(0).Rows.Add(rowTL)


            End If
        Next
    End Sub

    Private Sub CheckDelivery(ByVal dv As DataView)
        Dim rowTL As DataRow

        Dim strWrong As New System.Text.StringBuilder
        Dim decTotalAmt As Decimal
        Dim decTax As Decimal
        Dim decAmt As Decimal
        For index As Integer = 0 To dv.Count - 1

            decTotalAmt = 0
            decTax = 0
            decAmt = 0
            strWrong.Remove(0, strWrong.Length)

            decTotalAmt = CDec(dv(index)("SubTotal"))
            decTax = CDec(dv(index)("ValueAddTax"))
            decAmt = CDec(dv(index)("Amount"))

            ' Same rules as CheckPurchase, except that every delivery is checked, the customer ID
            ' takes the supplier ID's place, and each reported row gets the same TableName.
            If Not IsDBNull(dv(index)("ErrorReason")) AndAlso CStr(dv(index)("ErrorReason")) <> "" Then
                strWrong.Append(CStr(dv(index)("ErrorReason")))
            Else
                If IsDBNull(dv(index)("CustomerID")) OrElse CStr(dv(index)("CustomerID")) = "" Then
                    strWrong.Append("客戶代號未輸入。")
                End If
                If IsDBNull(dv(index)("InvoiceNo")) OrElse CStr(dv(index)("InvoiceNo")) = "" Then
                    strWrong.Append("發票號碼未輸入。")
                End If
                If decTotalAmt <> 0 Then
                    If Not IsDBNull(dv(index)("TaxType")) AndAlso CStr(dv(index)("TaxType")) = "1" Then
                        If decTax <> objUtility.RoundValue(CDec(decTotalAmt * 0.05), 0) Then strWrong.Append("稅額 <> 5%  。")
                    End If
                    If decAmt <> decTotalAmt + decTax Then strWrong.Append("總計<>金額 + 稅額。")
                    If decTotalAmt <> CDec(dv(index)("DetailAmount")) Then strWrong.Append("單頭總銷售額<>單據明細金額加總。")
                Else
                    strWrong.Append("無銷貨金額。")
                End If
            End If

            If strWrong.ToString <> "" Then
                rowTL = myDataset.Tables("TL200").NewRow
                rowTL("ID") = dv(index)("DeliveryID")
                rowTL("Date") = dv(index)("DeliveryDate")
                rowTL("ErrorReason") = strWrong.ToString
                rowTL("TableName") = "銷貨"
                myDataset.Tables(0).Rows.Add(rowTL)

            End If
        Next
    End Sub

#End Region 'Method

End Class
