' Collects a date range and a department-number range, runs the sp_PRT110 stored procedure with
' them and returns the rows in a DataSet table named VouCash. Callers set the write-only
' properties and then call CreateDataSet, and any property left unset keeps its field default.
' Errors while opening or filling are shown in a warning message box, and the DataSet is still
' returned, empty if nothing was filled.
Imports System.Windows.Forms

Public Class PRT110
    Inherits DataObject

    Private mStrBegNo As String = ""
    ''' <summary>
    ''' The upper department bound starts as Chr(255) alone until EndNo is set.
    ''' </summary>
    Private mStrEndNo As String = Chr(255)
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"

    WriteOnly Property BegNo() As String
        Set(ByVal value As String)
            mStrBegNo = value
        End Set
    End Property

    WriteOnly Property EndNo() As String
        Set(ByVal value As String)
            ' The given text is stored with Chr(255) appended, so "D05" is stored as "D05" &
            ' Chr(255).
            mStrEndNo = value & Chr(255)
        End Set
    End Property

    WriteOnly Property BegDate() As String
        Set(ByVal value As String)
            ' IIf evaluates both branches and returns Object, hence the ToString call. Text that
            ' IsDate rejects, such as "" or "abc", is replaced by 1911/1/1 before formatting.
            mstrBegDate = IIf(IsDate(value), value, "1911/1/1").ToString
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set
    End Property


    WriteOnly Property EndDate() As String
        Set(ByVal value As String)
            mstrEndDate = IIf(IsDate(value), value, "9999/12/31").ToString
            mstrEndDate = Format(mstrEndDate, "Short Date")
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
                .CommandText = "sp_PRT110"
                .Parameters.Add("@BegDate", SqlDbType.DateTime).Value = mstrBegDate
                .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = mstrEndDate
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "VouCash")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs whether or not Open succeeded, so the connection is closed on the success path
            ' and the error path alike.
            objConn.Close()
        End Try
        Return objDs
    End Function

End Class
