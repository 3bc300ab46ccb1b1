' Collects a year-and-month range and a department-number range, then runs sp_PRT170 and returns
' the rows in a DataSet table named LogBal. Years and months are passed as separate begin and end
' strings. Callers set the write-only properties first, and unset years and months are sent as
' empty strings. Errors are shown in a warning message box, and the DataSet is returned
' regardless.
Imports System.Windows.Forms

Public Class PRT170
    Inherits DataObject
    Private mStrBegYear As String = ""
    Private mStrEndYear As String = ""
    Private mstrBegMon As String = ""
    Private mstrEndMon As String = ""
    Private mStrBegNo As String = ""
    ''' <summary>
    ''' Chr(255) alone is the upper department bound when EndNo is never set.
    ''' </summary>
    Private mStrEndNo As String = Chr(255)

    WriteOnly Property BegNo() As String
        Set(ByVal value As String)
            mStrBegNo = value
        End Set
    End Property
    WriteOnly Property EndNo() As String
        Set(ByVal value As String)
            ' Stores the text with Chr(255) appended, for example "D05" becomes "D05" & Chr(255).
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    WriteOnly Property BegYear() As String
        Set(ByVal value As String)
            mStrBegYear = value
        End Set
    End Property
    WriteOnly Property EndYear() As String
        Set(ByVal value As String)
            mStrEndYear = value
        End Set
    End Property
    WriteOnly Property BegMon() As String
        Set(ByVal value As String)
            mstrBegMon = value
            ' A one-character month gets a leading zero, so "1" becomes "01". Longer or empty text
            ' is left as is.
            If mstrBegMon.Length = 1 Then mstrBegMon = "0" & mstrBegMon
        End Set
    End Property
    WriteOnly Property EndMon() As String
        Set(ByVal value As String)
            mstrEndMon = value
            ' Padded the same way as BegMon, so "9" becomes "09".
            If mstrEndMon.Length = 1 Then mstrEndMon = "0" & mstrEndMon
        End Set
    End Property
    Public Function CreateDataSet() As DataSet
        Dim objDs As New DataSet
        Dim objConn As New SqlClient.SqlConnection(ConnectionString)
        Dim objCmd As New SqlClient.SqlCommand
        Dim objDa As New SqlClient.SqlDataAdapter

        Try
            With objCmd
                objConn.Open()
                .Connection = objConn
                .CommandType = CommandType.StoredProcedure
            End With

            With objCmd
                .CommandText = "sp_PRT170"
                ' Year and month go as separate begin and end values. For example, 2020/11 through
                ' 2021/02 is sent as "2020", "2021", "11" and "02".
                .Parameters.Add("@BegYear", SqlDbType.VarChar, 4).Value = mStrBegYear
                .Parameters.Add("@EndYear", SqlDbType.VarChar, 4).Value = mStrEndYear
                .Parameters.Add("@BegMon", SqlDbType.VarChar, 2).Value = mstrBegMon
                .Parameters.Add("@EndMon", SqlDbType.VarChar, 2).Value = mstrEndMon
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "LogBal")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs whether or not Open succeeded, so the connection is closed on every path.
            objConn.Close()
        End Try
        Return objDs
    End Function

End Class
