Imports System.Data.SqlClient
Imports AuthKeyGenerator

Public Class SY150
    Inherits DataObject


    Public Sub New()

    End Sub

    Private objParameter As New SetParameter
    Private _strRegisterCode As String = ""
    Private _strCompanyName As String = ""

    ''' <summary>
    ''' Each Get reloads the stored value and overwrites the field, so a value assigned through Set
    ''' is replaced on the next read.
    ''' </summary>
    Public Property CompanyName() As String
        Get
            _strCompanyName = objParameter.GetCompanyData("comCompanyName")
            Return _strCompanyName
        End Get
        Set(ByVal Value As String)
            _strCompanyName = Value
        End Set
    End Property

    Public Property RegisterCode() As String
        Get
            _strRegisterCode = objParameter.GetCompanyData("comRegisterCode")
            Return _strRegisterCode
        End Get
        Set(ByVal Value As String)
            _strRegisterCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Validates the stored registration by reading both values through the getters. An empty
    ''' stored company name returns False without computing a key.
    ''' </summary>
    Public Function CheckRegisterCode() As Boolean

        Dim tmpCompanyName As String = CompanyName
        If tmpCompanyName <> "" Then
            Dim tmpRegisterCode As String = RegisterCode
            Return CheckRegisterCode(tmpRegisterCode)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The key is derived from the company name field joined with ProgramVersion. The expected code
    ''' is the key's first 3 characters plus its last 7, e.g. key "ABCDEFGHIJKLMNOP" gives
    ''' "ABCJKLMNOP".
    ''' </summary>
    Private Function CheckRegisterCode(ByVal CheckCode As String) As Boolean
        Dim Key As New KeyGenerator(KeyGenHashingAlgorithm.MD5)
        Dim tmpKey As String
        Dim MachineID As String = ProgramVersion
        tmpKey = Key.keyGen(_strCompanyName & MachineID)
        Return CheckCode = tmpKey.Substring(0, 3) & Right(tmpKey, 7)

    End Function

    Public Function DataCount() As Integer
        Dim cnErp As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_DataCount", cnErp)
        Dim iCount As Integer = 0

        cnErp.Open()
        cmd.CommandType = CommandType.StoredProcedure
        ' A null scalar converts to 0, so an empty result counts as no data.
        iCount = CInt(cmd.ExecuteScalar)

        cnErp.Close()

        Return iCount

    End Function

    ''' <summary>
    ''' Checks the fields as last assigned through the setters, not the stored values. A mismatch
    ''' returns the invalid-code message without opening a connection.
    ''' </summary>
    Public Function UpdateRegisterData() As String
        Dim cnErp As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_UpdateCompanyData2", cnErp)
        Dim strReturn As String = ""
        If CheckRegisterCode(_strRegisterCode) Then
            cnErp.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@CompanyName", _strCompanyName)
            cmd.Parameters.Add("@RegisterCode", _strRegisterCode)


            Try
                ' One or more affected rows yields the success message, otherwise the failure
                ' message. A database exception returns its own message text instead.
                strReturn = CStr(IIf(cmd.ExecuteNonQuery() >= 1, "啟動成功!!", "啟動失敗!!"))
            Catch ex As Exception
                strReturn = ex.Message
            End Try
            cnErp.Close()
        Else
            strReturn = "授權碼無效!!"
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Writes the current company name and code without checking the code first, returning the same
    ''' kind of message string as UpdateRegisterData.
    ''' </summary>
    Public Function UpdateRegisterData2() As String
        Dim cnErp As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_UpdateCompanyData2", cnErp)
        Dim strReturn As String = ""
        cnErp.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@CompanyName", _strCompanyName)
        cmd.Parameters.Add("@RegisterCode", _strRegisterCode)


        Try
            strReturn = CStr(IIf(cmd.ExecuteNonQuery() >= 1, "儲存成功!!", "儲存失敗!!"))
        Catch ex As Exception
            strReturn = ex.Message
        End Try
        cnErp.Close()
        Return strReturn
    End Function

End Class
