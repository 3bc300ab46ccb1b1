' Keeps the company's settings as string fields and moves them between the form and the database
' through stored procedures. Some getters re-read their value through GetCompanyData on every
' access and overwrite the field; the other getters just return the field. UpdateSetParameter
' writes most fields in one call, and HyperWebString is saved separately by UpdateSingleParameter.
' Because of the re-reading getters, a new value has to be saved before that property is read
' again, or the stored value replaces it.
Option Strict On
Imports System.Data.SqlClient

Public Class SetParameter
    Inherits DataObject

    Private _strUnifyNo As String = ""              '統一編號
    Private _strCompanyName As String = ""          '公司沖銷發票用名定
    Private _strAttribName As String = ""           '負責人 and 統編用名稱
    Private _strAddress As String = ""              '地址
    Private _strTaxNo As String = ""                '扣繳單位編號
    Private _strTel As String = ""                  '電話
    Private _strFax As String = ""                  '傳真
    Private _strIndustryID As String = ""           '行業編號
    Private _strBoss As String = ""                 '負責人
    Private _strEmail As String = ""                '電子信箱
    Private _strSite As String = ""                 '站台
    Private _UseHyperWeb As String = ""             '是否使用超連接
    Private _HyperWebString As String = ""          '超連接設定
    Private _strRegisterCode As String = ""         '註冊碼

    Public Property UnifyNo() As String
        Get
            Return _strUnifyNo
        End Get
        Set(ByVal Value As String)
            _strUnifyNo = Value
        End Set
    End Property

    '抓報表要抬頭 用
    Public ReadOnly Property ReportCompanyName() As String
        Get
            ' Returns the cached field without a database read, so it is filled only after
            ' CompanyName was read or set on this instance.
            Return _strCompanyName
        End Get
    End Property

    Public Property CompanyName() As String
        Get
            ' Each read runs sp_ParamSelect through GetCompanyData and overwrites the field, so a
            ' value set here is lost on the next get.
            _strCompanyName = GetCompanyData("comCompanyName")
            Return _strCompanyName
        End Get
        Set(ByVal Value As String)
            _strCompanyName = Value
        End Set
    End Property

    Public Property AttribName() As String
        Get
            Return _strAttribName
        End Get
        Set(ByVal Value As String)
            _strAttribName = Value
        End Set
    End Property


    Public Property Address() As String
        Get
            ' UpdateSetParameter sends _strAddress, so reading Address after setting it and before
            ' updating sends the stored address back instead of the new one.
            _strAddress = GetCompanyData("comAddress")
            Return _strAddress
        End Get
        Set(ByVal Value As String)
            _strAddress = Value
        End Set
    End Property

    Public Property TaxNo() As String
        Get
            Return _strTaxNo
        End Get
        Set(ByVal Value As String)
            _strTaxNo = Value
        End Set
    End Property

    Public Property Tel() As String
        Get
            ' Same re-read as Address: reading Tel between setting it and calling
            ' UpdateSetParameter replaces the new value.
            _strTel = GetCompanyData("comTel")
            Return _strTel
        End Get
        Set(ByVal Value As String)
            _strTel = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            _strFax = GetCompanyData("comFax")
            Return _strFax
        End Get
        Set(ByVal Value As String)
            _strFax = Value
        End Set
    End Property

    Public Property IndustryID() As String
        Get
            Return _strIndustryID
        End Get
        Set(ByVal Value As String)
            _strIndustryID = Value
        End Set
    End Property

    Public Property Boss() As String
        Get
            Return _strBoss
        End Get
        Set(ByVal Value As String)
            _strBoss = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _strEmail
        End Get
        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Return _strSite
        End Get
        Set(ByVal Value As String)
            _strSite = Value
        End Set
    End Property

    Public Property UseHyperWeb() As String
        Get
            _UseHyperWeb = GetCompanyData("comUseHyperWeb")
            ' An empty stored value is reported as "0", and so is a failed read, because
            ' GetCompanyData returns "" on errors. The field itself keeps the empty string.
            Return IIf(_UseHyperWeb = "", "0", _UseHyperWeb).ToString
        End Get

        Set(ByVal Value As String)
            _UseHyperWeb = Value
        End Set
    End Property

    Public Property HyperWebString() As String
        Get
            ' Only UpdateSingleParameter saves this value, under the same name comHyperWebString
            ' that is read here; UpdateSetParameter does not send it.
            _HyperWebString = GetCompanyData("comHyperWebString")
            Return _HyperWebString
        End Get
        Set(ByVal Value As String)
            _HyperWebString = Value
        End Set
    End Property

    ''' <summary>
    ''' Open is outside the Try, so a connection failure goes to the caller, and so does a failed
    ''' Fill, after the connection is closed.
    ''' </summary>
    Public Function CreateDataset() As DataSet
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand("sp_SelectCompanyData", objConn)
        Dim objDa As New SqlDataAdapter(objCommand)
        Dim objDs As New DataSet

        objConn.Open()
        With objCommand
            .CommandType = CommandType.StoredProcedure
            Try
                objDa.Fill(objDs, "CompanyData")
            Finally
                objConn.Close()
            End Try
        End With

        Return objDs
    End Function

    Public Function UpdateSetParameter() As String
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand("sp_UpdateCompanyData", objConn)
        Dim strResult As String = ""

        ' Open is outside the Try, so a connection failure reaches the caller; only errors from
        ' the execution come back as the returned text.
        objConn.Open()
        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@UnifyNo", SqlDbType.NVarChar, 8).Value = _strUnifyNo
            .Parameters.Add("@AttribName", SqlDbType.NVarChar, 200).Value = _strAttribName
            .Parameters.Add("@Address", SqlDbType.NVarChar, 200).Value = _strAddress
            .Parameters.Add("@TaxNo", SqlDbType.NVarChar, 200).Value = _strTaxNo
            .Parameters.Add("@Tel", SqlDbType.NVarChar, 200).Value = _strTel
            .Parameters.Add("@Fax", SqlDbType.NVarChar, 200).Value = _strFax
            .Parameters.Add("@IndustryID", SqlDbType.NVarChar, 200).Value = _strIndustryID
            .Parameters.Add("@Boss", SqlDbType.NVarChar, 200).Value = _strBoss
            .Parameters.Add("@Email", SqlDbType.NVarChar, 200).Value = _strEmail
            .Parameters.Add("@Site", SqlDbType.NVarChar, 200).Value = _strSite
            ' The raw field is sent, not the getter's result, so the "0" default is not applied
            ' here.
            .Parameters.Add("@UseHyperWeb", SqlDbType.NVarChar, 1).Value = _UseHyperWeb

            Try
                ' Any positive affected-row count gives the success message and zero gives the
                ' failure message; an exception's message replaces both.
                strResult = CStr(IIf(.ExecuteNonQuery >= 1, "更新成功!!", "更新失敗!!"))
            Catch objException As Exception
                strResult = objException.Message
            End Try
        End With
        objConn.Close()
        Return strResult
    End Function

    Public Function UpdateSingleParameter() As String
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand("sp_ParamUpdate", objConn)
        Dim strResult As String = ""

        objConn.Open()
        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@ParName", SqlDbType.NVarChar, 20).Value = "comHyperWebString"
            .Parameters.Add("@ParValue", SqlDbType.NVarChar, 200).Value = _HyperWebString

            Try
                strResult = CStr(IIf(.ExecuteNonQuery >= 1, "更新成功!!", "更新失敗!!"))
            Catch objException As Exception
                strResult = objException.Message
            End Try
        End With
        objConn.Close()
        Return strResult
    End Function

    Public Function GetCompanyData(ByVal strParName As String) As String
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand("sp_ParamSelect", objConn)
        Dim strResult As String = ""

        objConn.Open()
        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@ParName", SqlDbType.NVarChar, 20).Value = strParName
            .Parameters.Add("@ParValue", SqlDbType.NVarChar, 200, "@ParValue").Direction = ParameterDirection.Output
            Try
                .ExecuteNonQuery()
                ' A DBNull output or any execution error leaves the result as ""; only a failed
                ' Open escapes to the caller.
                If Not IsDBNull(.Parameters("@ParValue").Value) Then
                    strResult = CStr(.Parameters("@ParValue").Value)
                End If
            Catch objException As Exception

            End Try
        End With
        objConn.Close()

        Return strResult
    End Function
End Class
