' Collects a year, a month and a department-number range, runs sp_PRT160 and returns the rows in a
' DataSet table named Profit. Callers set the write-only properties before calling CreateDataSet.
' Year and month stay empty strings unless they are set.
Imports System.Windows.Forms

Public Class PRT160
    Inherits DataObject

    Private mStrBegNo As String = ""
    Private mStrEndNo As String = Chr(255)
    Private mstrYear As String = ""
    Private mstrMon As String = ""

    WriteOnly Property BegNo() As String
        Set(ByVal value As String)
            mStrBegNo = value
        End Set
    End Property
    WriteOnly Property EndNo() As String
        Set(ByVal value As String)
            ' Stores the given text with Chr(255) appended. The default is Chr(255) alone.
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    WriteOnly Property Year() As String
        Set(ByVal value As String)
            ' Stored exactly as given. No check is made that it is numeric or four characters
            ' long.
            mstrYear = value
        End Set
    End Property
    WriteOnly Property Mon() As String
        Set(ByVal value As String)
            mstrMon = value
            ' A one-character month is left-padded with zero: "3" becomes "03", while "12" and ""
            ' are kept unchanged.
            If mstrMon.Length = 1 Then mstrMon = "0" & mstrMon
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
                .CommandText = "sp_PRT160"
                .Parameters.Add("@Year", SqlDbType.VarChar, 4).Value = mstrYear
                .Parameters.Add("@Mon", SqlDbType.VarChar, 2).Value = mstrMon
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo
            End With

            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "Profit")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs whether or not Open succeeded. A failure is reported through the message box
            ' above.
            objConn.Close()
        End Try
        Return objDs
    End Function
End Class
