' Holds date, ID and department-number bounds for two stored procedures, sp_PRT130 and
' sp_PRT130_2. Both are called with the same six parameters and fill a table named VouCash.
' GetProfile returns one shared instance, so bounds set by one caller are still in place when
' another caller runs either query. Each query method builds its own connection, command and new
' DataSet, so calling one does not affect the result of the other. Errors appear in a warning
' message box and do not propagate, and the DataSet is returned either way.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class PRT130
    Inherits DataObject

    Private mStrBegNo As String = ""
    Private mStrEndNo As String = Chr(255)
    Private mStrBegID As String = ""
    Private mStrEndID As String = Chr(255)
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"
    Private mstrReData As String = ""

    ''' <summary>
    ''' Stays Nothing until the first GetProfile call and is kept after that.
    ''' </summary>
    Private Shared MyProfile As PRT130

    ''' <summary>
    ''' Creates the instance lazily on first use and returns that same instance on every later call.
    ''' </summary>
    Public Shared Function GetProfile() As PRT130
        If MyProfile Is Nothing Then
            MyProfile = New PRT130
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
            ' Stores the text with Chr(255) appended, for example "D05" becomes "D05" & Chr(255).
            ' The getter returns that suffixed form.
            mStrEndNo = value & Chr(255)
        End Set
    End Property
    Property BegID() As String
        Get
            Return mStrBegID
        End Get
        Set(ByVal value As String)
            mStrBegID = value
        End Set
    End Property
    Property EndID() As String
        Get
            Return mStrEndID
        End Get
        Set(ByVal value As String)
            ' Follows the same rule as EndNo. Reading it back after setting "E01" gives "E01" &
            ' Chr(255).
            mStrEndID = value & Chr(255)
        End Set
    End Property
    Property BegDate() As String
        Get
            Return mstrBegDate
        End Get
        Set(ByVal value As String)
            ' IIf evaluates both branches and returns Object, hence ToString. Empty or non-date
            ' text is replaced with 1911/1/1 before formatting.
            mstrBegDate = IIf(IsDate(value), value, "1911/1/1").ToString
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set

    End Property
    Property EndDate() As String
        Get
            Return mstrEndDate
        End Get
        Set(ByVal value As String)
            ' Empty or non-date text is replaced with 9999/12/31 before formatting.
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
                .CommandText = "sp_PRT130"
                ' The date fields are strings, and they are converted to datetime when the command
                ' runs. Text that cannot be converted ends in the catch below.
                .Parameters.Add("@BegDate", SqlDbType.DateTime).Value = mstrBegDate
                .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = mstrEndDate
                .Parameters.Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
                .Parameters.Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "VouCash")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs whether or not Open succeeded, so the connection is closed on every path.
            objConn.Close()
        End Try
        Return objDs
    End Function
    ''' <summary>
    ''' Same steps and parameters as CreateDataSet, but it calls sp_PRT130_2. The result is still
    ''' put in a table named VouCash, in a separate DataSet.
    ''' </summary>
    Public Function CreateDataSet2() As DataSet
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
                .CommandText = "sp_PRT130_2"
                .Parameters.Add("@BegDate", SqlDbType.DateTime).Value = mstrBegDate
                .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = mstrEndDate
                .Parameters.Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
                .Parameters.Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
                .Parameters.Add("@BegDepNo", SqlDbType.VarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.VarChar, 10).Value = mStrEndNo

            End With

            objDa.SelectCommand = objCmd
            objDa.Fill(objDs, "VouCash")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Closes this method's own connection on both the success path and the error path.
            objConn.Close()
        End Try
        Return objDs
    End Function
End Class
