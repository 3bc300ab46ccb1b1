' Holds a date range and a department-number range on one shared instance from GetProfile, and
' runs sp_PRT150 with them. The rows go into a DataSet table named Profit. Bounds can be read back
' in the form that will be sent. Errors are reported in a warning message box instead of being
' thrown.
Imports System.Windows.Forms

Public Class PRT150
    Inherits DataObject

    Private mStrBegNo As String = ""
    Private mStrEndNo As String = Chr(255)
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"
    Private mstrReData As String = ""

    ''' <summary>
    ''' Created by the first GetProfile call and reused after that.
    ''' </summary>
    Private Shared MyProfile As PRT150

    ''' <summary>
    ''' Lazily creates the single instance, so bounds set by one caller persist for later callers
    ''' until they are overwritten.
    ''' </summary>
    Public Shared Function GetProfile() As PRT150
        If MyProfile Is Nothing Then
            MyProfile = New PRT150
        End If
        Return MyProfile
    End Function

    Property BegNo() As String
        Get
            Return mStrBegNo
        End Get
        Set(ByVal value As String)
            mStrBegNo = value
        End Set
    End Property
    Property EndNo() As String
        Get
            Return mStrEndNo
        End Get
        Set(ByVal value As String)
            ' Reading EndNo back after setting "D05" returns "D05" & Chr(255).
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    Property BegDate() As String
        Get
            Return mstrBegDate
        End Get
        Set(ByVal value As String)
            ' IIf returns Object, hence ToString. Empty or invalid text becomes 1911/1/1 before
            ' formatting.
            mstrBegDate = IIf(IsDate(value), value, "1911/1/1").ToString
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set

    End Property
    Property EndDate() As String
        Get
            Return mstrEndDate
        End Get
        Set(ByVal value As String)
            ' Invalid text becomes 9999/12/31 before formatting.
            mstrEndDate = IIf(IsDate(value), value, "9999/12/31").ToString
            mstrEndDate = Format(mstrEndDate, "Short Date")
        End Set
    End Property
    Property ReData() As String
        Get
            Return mstrReData
        End Get
        Set(ByVal value As String)
            mstrReData = value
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
                .CommandText = "sp_PRT150"
                .Parameters.Add("@BegDate", SqlDbType.DateTime).Value = mstrBegDate
                .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = mstrEndDate
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            ' Table name Profit, used by callers to locate the rows.
            objDa.Fill(objDs, "Profit")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Closes the connection on both the success path and the failure path. The DataSet is
            ' returned even when Fill never ran.
            objConn.Close()
        End Try
        Return objDs
    End Function
End Class
