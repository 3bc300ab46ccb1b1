Option Strict On
Imports System.Data.SqlClient

Public Class UserAuth
    Inherits DataObject

#Region "equal ms acc function"
    'login validate check
    Public Function LoginValidated(ByVal UserNo As String, ByVal Password As String) As Boolean
        Dim blnResult As Boolean = False
        ' ConnectionString comes from the DataObject base class; each call opens its own
        ' connection and closes it before returning.
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand
        Dim strResult As String

        objCommand.CommandText = "SELECT UserID FROM Users WHERE UserID = @UserNo AND PasswordCode = @Password"
        objCommand.Parameters.Add(New SqlParameter("@UserNo", SqlDbType.NVarChar, 20))
        objCommand.Parameters.Add(New SqlParameter("@Password", SqlDbType.NVarChar, 20))
        objCommand.Parameters(0).Value = UserNo
        objCommand.Parameters(1).Value = Password

        objCommand.Connection = objConn
        Try
            objConn.Open()
            ' ExecuteScalar returns the first column of the first row, or Nothing when no user
            ' matches, and CStr keeps that as Nothing.
            strResult = CStr(objCommand.ExecuteScalar())
            ' Trim drops padding from the stored ID before the exact, case-sensitive match, so
            ' "A01  " matches "A01".
            If Not strResult Is Nothing AndAlso strResult.Trim = UserNo Then
                blnResult = True
            End If
        Finally
            ' The connection closes even when Open or the query throws, and the exception still
            ' reaches the caller.
            objConn.Close()
        End Try

        Return blnResult
    End Function

    '從資料庫取得相關的授權資料
    Private Function GetAuthorizationData(ByVal currentUserNo As String, ByVal runAt As String, ByRef connDB As SqlConnection) As SqlDataReader
        Dim cmdAuth As New SqlCommand
        With cmdAuth
            ' connDB must already be open, because ExecuteReader needs an open connection.
            .Connection = connDB
            .CommandType = CommandType.StoredProcedure
            .CommandText = "sp_GetAuthorizationData"
            .Parameters.Add(New SqlParameter("@userNo", SqlDbType.NVarChar, 20))
            .Parameters(0).Value = currentUserNo
            .Parameters.Add(New SqlParameter("@runat", SqlDbType.NVarChar, 20))
            .Parameters(1).Value = runAt
        End With

        Try
            ' The returned reader keeps connDB busy until the caller closes it.
            Return cmdAuth.ExecuteReader()
        Catch ex As Exception
            ' Any failure yields Nothing, so callers must check before reading.
            Return Nothing
        End Try
    End Function
#End Region

End Class
