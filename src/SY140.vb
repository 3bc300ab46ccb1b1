Imports System.Data.SqlClient

Public Class SY140
    Inherits DataObject

    ''' <summary>
    ''' All three values are write-only and must be set before calling. CheckUserPassword needs
    ''' UserID and OldPassword, and UpdatePassword needs UserID and NewPassword.
    ''' </summary>
    Private mStrUserID As String = ""
    Private mStrOldPassword As String = ""
    Private mStrNewPassword As String = ""

    Public WriteOnly Property UserID() As String
        Set(ByVal Value As String)
            mStrUserID = Value
        End Set
    End Property

    Public WriteOnly Property OldPassword() As String
        Set(ByVal Value As String)
            mStrOldPassword = Value
        End Set
    End Property

    Public WriteOnly Property NewPassword() As String
        Set(ByVal Value As String)
            mStrNewPassword = Value
        End Set
    End Property

    Public Function CheckUserPassword() As Boolean
        Dim cnErp As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_INVCheckUserPassword", cnErp)
        Dim bFlag As Boolean = False

        cnErp.Open()

        With cmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@UserID", SqlDbType.VarChar, 10)
            .Parameters.Add("@Password", SqlDbType.VarChar, 10)
            .Parameters("@UserID").Value = mStrUserID
            .Parameters("@Password").Value = mStrOldPassword
            ' The procedure is expected to return 1 for a match. A null result converts to 0, and
            ' any other value also gives False.
            bFlag = CInt(.ExecuteScalar()) = 1
        End With

        cnErp.Close()

        Return bFlag
    End Function

    Public Function UpdatePassword() As Boolean
        Dim cnErp As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_INVUpdatePassword", cnErp)
        Dim bFlag As Boolean = False

        cnErp.Open()

        With cmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@UserID", SqlDbType.VarChar, 10).Value = mStrUserID
            .Parameters.Add("@NewPassword", SqlDbType.VarChar, 10).Value = mStrNewPassword

            ' Success means exactly one row changed, so zero rows, or several rows sharing the ID,
            ' both return False.
            bFlag = .ExecuteNonQuery() = 1
        End With

        cnErp.Close()

        Return bFlag
    End Function
End Class
