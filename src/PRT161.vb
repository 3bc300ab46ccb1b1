' Collects a year, a month and a department-number range, then runs two stored procedures in turn
' on one connection. sp_PRT161 fills table PRT161 and sp_PRT162 fills table PRT162 in the same
' DataSet. If the first call fails, the second is skipped and the DataSet holds at most what was
' filled before the error.
Imports System.Windows.Forms

Public Class PRT161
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
            ' Stores the given text with Chr(255) appended, for example "D05" becomes "D05" &
            ' Chr(255).
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    WriteOnly Property Year() As String
        Set(ByVal value As String)
            mstrYear = value
        End Set
    End Property
    WriteOnly Property Mon() As String
        Set(ByVal value As String)
            mstrMon = value
            ' Pads a single-digit month, so "7" becomes "07".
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
                .CommandText = "sp_PRT161"
                .Parameters.Add("@Year", SqlDbType.VarChar, 4).Value = mstrYear
                .Parameters.Add("@Mon", SqlDbType.VarChar, 2).Value = mstrMon
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo
            End With
            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "PRT161")
            'sp_PRT162
            With objCmd
                ' Only the procedure name changes. The four parameters added above stay on the
                ' command, so sp_PRT162 gets the same year, month and department bounds.
                .CommandText = "sp_PRT162"
            End With
            objDa.SelectCommand = objCmd
            ' Adds a second table to the same DataSet, next to PRT161.
            objDa.Fill(objDs, "PRT162")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs after both fills or after the first failure.
            objConn.Close()
        End Try
        Return objDs
    End Function

   
End Class
