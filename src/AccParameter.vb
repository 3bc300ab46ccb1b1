Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports AuthKeyGenerator.Generating
''' <summary>
''' Holds one set of accounting parameters as plain string properties and moves them to and from the
''' database through stored procedures. Each method opens its own connection from the inherited
''' ConnectionString and closes it before returning. The properties do no checking, so
''' UpdateSetParameter sends whatever they hold.
''' </summary>
Public Class AccParameter
    Inherits DataObject

#Region " ¤¸¥ó²]©w°Ï "

    'Designer

    Private _strDateStyle As String = ""
    Private _strVouEncode As String = ""
    ''' <summary>
    ''' CloseDate is kept with the other values, but UpdateSetParameter does not send it, so setting
    ''' it never changes stored data.
    ''' </summary>
    Private _strCloseDate As String = ""
    Private _strYear As String = ""
    Private _strMon As String = ""
    Private _strCur As String = ""
    Private _str1111 As String = ""
    Private _str3351 As String = ""
    Private _str3352 As String = ""
    Private _str3353 As String = ""
    Private _strStart As String = ""

#End Region

#Region "  Property Procedures  "

    Public Property DateStyle() As String
        Get
            Return _strDateStyle
        End Get
        Set(ByVal Value As String)
            _strDateStyle = Value
        End Set
    End Property

    Public Property VouEncode() As String
        Get
            Return _strVouEncode
        End Get
        Set(ByVal Value As String)
            _strVouEncode = Value
        End Set
    End Property

    Public Property CloseDate() As String
        Get
            Return _strCloseDate
        End Get
        Set(ByVal Value As String)
            _strCloseDate = Value
        End Set
    End Property

    Public Property Year() As String
        Get
            Return _strYear
        End Get
        Set(ByVal Value As String)
            _strYear = Value
        End Set
    End Property

    Public Property Mon() As String
        Get
            Return _strMon
        End Get
        Set(ByVal Value As String)
            _strMon = Value
        End Set
    End Property

    Public Property Cur() As String
        Get
            Return _strCur
        End Get
        Set(ByVal Value As String)
            _strCur = Value
        End Set
    End Property

    Public Property a1111() As String
        Get
            Return _str1111
        End Get
        Set(ByVal Value As String)
            _str1111 = Value
        End Set
    End Property

    Public Property a3351() As String
        Get
            Return _str3351
        End Get
        Set(ByVal Value As String)
            _str3351 = Value
        End Set
    End Property

    Public Property a3352() As String
        Get
            Return _str3352
        End Get
        Set(ByVal Value As String)
            _str3352 = Value
        End Set
    End Property

    Public Property a3353() As String
        Get
            Return _str3353
        End Get
        Set(ByVal Value As String)
            _str3353 = Value
        End Set
    End Property

    Public Property Start() As String
        Get
            Return _strStart
        End Get
        Set(ByVal Value As String)
            _strStart = Value
        End Set
    End Property


#End Region

#Region " Method "

    ''' <summary>
    ''' ·s¼W¨t²ÎÄѼÆ
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function CreateDataset() As DataSet
        ' Runs sp_SelectAccData and returns a new DataSet whose first result table is named
        ' AccParm. The connection is opened before the Try, so a failed Open throws at once. A
        ' failed Fill still closes the connection before its exception reaches the caller.
        Dim myConnection As New SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand("sp_SelectAccData", myConnection)
        Dim myDataAdapter As New SqlDataAdapter(myCommand)
        Dim objTmp As New DataSet
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure
            Try
                myDataAdapter.Fill(objTmp, "AccParm")
            Finally
                myConnection.Close()
            End Try
        End With
        Return objTmp
    End Function

    Public Function UpdateSetParameter() As String
        Dim myConnection As SqlConnection
        Dim myCommand As SqlCommand
        ' Once the command runs, the outcome goes back as text rather than as an exception: the
        ' success message, the failure message, or the exception's own message.
        Dim strReturn As String = ""
        myConnection = New SqlConnection(ConnectionString)
        myCommand = New SqlCommand("sp_UpdateAccData", myConnection)
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure

            ' Every property except CloseDate is bound here. An empty property is sent as an empty
            ' string, not as NULL.
            .Parameters.Add("@DateStyle", SqlDbType.VarChar, 1).Value = _strDateStyle
            .Parameters.Add("@VouEncode", SqlDbType.VarChar, 12).Value = _strVouEncode
            .Parameters.Add("@Year", SqlDbType.VarChar, 4).Value = _strYear
            .Parameters.Add("@Mon", SqlDbType.VarChar, 2).Value = _strMon
            .Parameters.Add("@Cur", SqlDbType.VarChar, 3).Value = _strCur
            .Parameters.Add("@a1111", SqlDbType.VarChar, 12).Value = _str1111
            .Parameters.Add("@a3351", SqlDbType.VarChar, 12).Value = _str3351
            .Parameters.Add("@a3352", SqlDbType.VarChar, 12).Value = _str3352
            .Parameters.Add("@a3353", SqlDbType.VarChar, 12).Value = _str3353
            .Parameters.Add("@Start", SqlDbType.VarChar, 4).Value = _strStart

            Try
                ' ExecuteNonQuery reports rows affected. One or more gives the success text. Zero,
                ' or -1 when the procedure turns row counts off with SET NOCOUNT ON, gives the
                ' failure text.
                strReturn = CStr(IIf(.ExecuteNonQuery() >= 1, "更新成功!!", "更新失敗!!"))
            Catch ex As Exception
                strReturn = ex.Message
            End Try
        End With
        ' Reached on both paths, since the Catch above swallows the exception; an exception from
        ' Open is not caught and reaches the caller.
        myConnection.Close()
        Return strReturn
    End Function


    Public Function UpdateSingleParameter() As String
        Dim myConnection As SqlConnection
        Dim myCommand As SqlCommand
        Dim strReturn As String = ""
        myConnection = New SqlConnection(ConnectionString)
        myCommand = New SqlCommand("sp_ParamUpdate", myConnection)
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure

            ' Only the fixed name comZendeFenString is sent, with no value, so any change it makes
            ' is decided inside sp_ParamUpdate. The returned text follows the same rule as
            ' UpdateSetParameter.
            .Parameters.Add("@ParName", SqlDbType.VarChar, 20).Value = "comZendeFenString"
            Try
                strReturn = CStr(IIf(.ExecuteNonQuery() >= 1, "更新成功!!", "更新失敗!!"))
            Catch ex As Exception
                strReturn = ex.Message
            End Try
        End With
        myConnection.Close()
        Return strReturn
    End Function


    Public Function GetCompanyData(ByVal strParName As String) As String
        Dim myConnection As New SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand("sp_ParamSelect", myConnection)
        Dim strReturn As String = ""
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@ParName", SqlDbType.VarChar, 20).Value = strParName
            ' @ParValue comes back as an output of up to 200 characters. The fourth argument only
            ' names a source column, which a plain ExecuteNonQuery does not use.
            .Parameters.Add("@ParValue", SqlDbType.VarChar, 200, "@ParValue").Direction = ParameterDirection.Output
            Try
                .ExecuteNonQuery()
                ' The output is read only after the command has run. A NULL leaves the empty
                ' string, so callers cannot tell NULL from a stored empty value.
                If Not IsDBNull(.Parameters("@ParValue").Value) Then
                    strReturn = CStr(.Parameters("@ParValue").Value)
                End If
            Finally
                myConnection.Close()
            End Try
        End With
        Return strReturn
    End Function

    Public Function CheckItemDetail() As Boolean 'As True if not referenced
        Dim myConnection As New SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand("sp_CheckItemDetail", myConnection)
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure
            Try
                ' True only when the first column of the first returned row converts to zero. When
                ' no row comes back, ExecuteScalar gives Nothing, CInt turns that into 0, and the
                ' result is also True.
                CheckItemDetail = (CInt(.ExecuteScalar) = 0)
            Finally
                myConnection.Close()
            End Try
        End With
    End Function

    Public Function CheckVouDetail() As Boolean 'As True if not referenced
        Dim myConnection As New SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand("sp_CheckVouDetail", myConnection)
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure
            Try
                ' Same rule as CheckItemDetail, applied to what sp_CheckVouDetail returns.
                CheckVouDetail = (CInt(.ExecuteScalar) = 0)
            Finally
                myConnection.Close()
            End Try
        End With
    End Function

#End Region

End Class
