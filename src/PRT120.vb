' Holds date, ID and department-number bounds and runs sp_PRT120 with all six of them, filling a
' table named VouCash. GetProfile returns one shared instance, so different callers set and read
' the same bounds. Each bound can be read back after it is set, in the form that will be sent to
' the database. CreateDataSet opens its own connection on each call and reports failures in a
' warning message box instead of throwing, then returns whatever was filled.
Imports System.Data.sqlclient
Imports System.Windows.Forms

Public Class PRT120
    Inherits DataObject

    Private mStrBegNo As String = ""
    Private mStrEndNo As String = Chr(255)
    Private mStrBegID As String = ""
    Private mStrEndID As String = Chr(255)
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"
    Private mstrReData As String = ""

    ''' <summary>
    ''' Created on the first GetProfile call and then kept for the rest of the process.
    ''' </summary>
    Private Shared MyProfile As PRT120

    ''' <summary>
    ''' Every call after the first returns the same instance. Values set through one caller stay
    ''' visible to the next until they are overwritten.
    ''' </summary>
    Public Shared Function GetProfile() As PRT120
        If MyProfile Is Nothing Then
            MyProfile = New PRT120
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
            ' Reading EndNo back returns the stored text with Chr(255) appended, not the text that
            ' was assigned.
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
            ' Follows the same rule as EndNo: "E01" is stored and read back as "E01" & Chr(255).
            ' Before any set, the value is Chr(255) alone.
            mStrEndID = value & Chr(255)
        End Set
    End Property
    Property BegDate() As String
        Get
            Return mstrBegDate
        End Get
        Set(ByVal value As String)
            ' Invalid text such as "2020/13/40" becomes 1911/1/1 before formatting, so the getter
            ' returns the formatted fallback and not the rejected text.
            mstrBegDate = IIf(IsDate(value), value, "1911/1/1").ToString
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set
        
    End Property
    Property EndDate() As String
        Get
            Return mstrEndDate
        End Get
        Set(ByVal value As String)
            ' An invalid or empty end date falls back to 9999/12/31 and is then formatted like
            ' BegDate.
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
                .CommandText = "sp_PRT120"
                ' The date strings are converted to datetime when the command runs. A value
                ' that cannot be converted ends up in the catch below.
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
            ' Runs on both the success path and the error path. The DataSet below is returned even
            ' when Fill never ran.
            objConn.Close()
        End Try
        Return objDs
    End Function

End Class
