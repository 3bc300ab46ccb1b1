' Collects a date range and a department-number range through write-only properties, then runs
' sp_PRT140 and returns its rows in a DataSet table named TrialBal. ID bounds can be set as well,
' but CreateDataSet sends only the dates and department numbers. Failures are shown in a warning
' message box and the DataSet is returned anyway.
Imports System.Windows.Forms

Public Class PRT140
    Inherits DataObject

    Private mStrBegNo As String = ""
    ''' <summary>
    ''' Chr(255) alone is the upper department bound used when EndNo is never set.
    ''' </summary>
    Private mStrEndNo As String = Chr(255)
    Private mStrBegID As String = ""
    Private mStrEndID As String = Chr(255)
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"

    WriteOnly Property BegNo() As String
        Set(ByVal value As String)
            mStrBegNo = value
        End Set
    End Property
    WriteOnly Property EndNo() As String
        Set(ByVal value As String)
            ' Stores the given text with Chr(255) appended, so "D05" is sent as "D05" & Chr(255).
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    WriteOnly Property BegID() As String
        Set(ByVal value As String)
            mStrBegID = value
        End Set
    End Property
    WriteOnly Property EndID() As String
        Set(ByVal value As String)
            mStrEndID = value & Chr(255)
        End Set
    End Property
    WriteOnly Property BegDate() As String
        Set(ByVal value As String)
            ' IIf returns Object, hence ToString. Text that IsDate rejects, including "", is
            ' replaced with 1911/1/1 before formatting.
            mstrBegDate = IIf(IsDate(value), value, "1911/1/1").ToString
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set

    End Property
    WriteOnly Property EndDate() As String
        Set(ByVal value As String)
            ' Rejected text falls back to 9999/12/31.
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
                .CommandText = "sp_PRT140"
                .Parameters.Add("@BegDate", SqlDbType.DateTime).Value = mstrBegDate
                .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = mstrEndDate
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            ' The table name TrialBal is the name callers use to find the rows in the returned
            ' DataSet.
            objDa.Fill(objDs, "TrialBal")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs whether or not Open succeeded.
            objConn.Close()
        End Try
        Return objDs
    End Function

    
End Class
