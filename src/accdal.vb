Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms

Imports QBOSSIDAL
Imports System.Security.Principal
Imports System.Threading

Imports Microsoft.Win32

''' <summary>
''' Lookup and bill queries against the database named by the inherited ConnectionString. Each
''' method builds its SQL in a StringBuilder, fills a new DataSet through a SqlDataAdapter and
''' reports any failure in a warning box instead of throwing.
''' </summary>
Public Class SelectData
    Inherits DataObject

    Private _mStrDataID As String
    ''' <summary>
    ''' Created in the constructor; SelectBilling uses it to read the "accDays" system parameter.
    ''' </summary>
    Dim objUtility As Utility
    Public Sub New()
        objUtility = New Utility
    End Sub


    ''' <summary>
    ''' Returns a DataSet holding one table named after the source table, such as "Department" for
    ''' key "DepNo", so callers read the result through Tables(thatName). The DataSet is created
    ''' before the query runs, so on an error the caller still gets a DataSet, only without the
    ''' table.
    ''' </summary>
    Public Function CreateDataSet(ByVal DataValue As String) As DataSet
        CreateDataSet = New DataSet
        Dim StrTableName As String
        Dim mySqlDataAdapter As SqlDataAdapter
        Dim Sbuf As New StringBuilder
        Try
            Sbuf.Remove(0, Sbuf.Length)
            ' Maps the lookup key to a query and a DataTable name; different keys can share a
            ' table name, so "ItemID" and "ItemID1" both fill a table called "AccItem".
            Select Case DataValue
                Case "ClassID"
                    StrTableName = "AccFourthClass"
                    Sbuf.Append("Select * FROM AccFourthClass Order by FourthClassID")
                Case "DepNo" '部門代號
                    StrTableName = "Department"
                    Sbuf.Append("Select * FROM Department Order by DepNo")
                Case "ItemID"
                    StrTableName = "AccItem"
                    Sbuf.Append("Select ItemID,ItemChineseName FROM AccItem Order by ItemID")
                Case "ItemID1"
                    StrTableName = "AccItem"
                    ' Same columns as "ItemID", restricted to items whose AccTorF flag is 1.
                    Sbuf.Append("Select ItemID,ItemChineseName FROM AccItem where AccTorF=1 Order by ItemID")
                Case "CustomerID"           '客戶代號
                    StrTableName = "Customer"
                    Sbuf.Append("Select CustomerID,CustomerAttribName FROM Customer Order by CustomerID")
                Case "SupplierID"           '供應商代號
                    StrTableName = "Supplier"
                    Sbuf.Append("Select SupplierID,SupplierAttribName FROM Supplier Order by SupplierID")
                Case "BankID"
                    StrTableName = "Bank"
                    Sbuf.Append("Select BankID,BankName FROM Bank Order by BankID")
                Case "RecordID"             '記帳群組代號
                    StrTableName = "AccRecord"
                    Sbuf.Append("Select RecordID,RecordName,")
                    ' Turns the VoucherType codes 1, 2 and 3 into Chinese labels in a computed
                    ' column named Type; any other code gives NULL, because the CASE has no ELSE.
                    Sbuf.Append("Type=case VoucherType ")
                    Sbuf.Append("  when '1' then '現金收入' ")
                    Sbuf.Append("  when '2' then '現金支出' ")
                    Sbuf.Append("  when '3' then '轉帳傳票'  end")
                    Sbuf.Append(" FROM AccRecord Order by RecordID")
                Case "AccountID"
                    StrTableName = "BankAccount"
                    ' The INNER JOIN leaves out any bank account whose BankID has no row in Bank.
                    Sbuf.Append("select BankAccount.AccountID,BankAccount.BankID,Bank.BankName,")
                    Sbuf.Append("BankAccount.AccountNo,BankAccount.EndBalance from BankAccount ")
                    Sbuf.Append(" INNER JOIN Bank ON Bank.BankID = BankAccount.BankID ")
                    Sbuf.Append(" Order by AccountID")
                Case "VoucherID"             '傳票代號
                    StrTableName = "AccVoucher"
                    Sbuf.Append("Select VoucherID,VoucherDate,Amount,")
                    Sbuf.Append("Type=case VoucherType ")
                    Sbuf.Append("  when '1' then '現金收入' ")
                    Sbuf.Append("  when '2' then '現金支出' ")
                    Sbuf.Append("  when '3' then '轉帳傳票'  end")
                    Sbuf.Append(" FROM AccVoucher Order by VoucherID")
                Case "UserID"
                    StrTableName = "Users"
                    Sbuf.Append("Select * FROM Users Order by UserID")
                Case "ModuleID"
                    StrTableName = "Modules"
                    Sbuf.Append("Select * FROM Modules Order by ModuleID")
                Case Else

            End Select
            ' The adapter opens and closes its own connection during Fill, so no connection is
            ' held after the call.
            mySqlDataAdapter = New SqlDataAdapter(Sbuf.ToString, ConnectionString)
            mySqlDataAdapter.Fill(CreateDataSet, StrTableName)
        Catch ex As Exception
            ' Errors are shown to the user and swallowed; the method then returns the empty
            ' DataSet created at the top.
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    '應收應付票據作業資料集
    Public Function SelectBilling() As DataSet
        ' Lists the bills that fall due exactly accDays days from today and whose Status is
        ' between '1' and '2'. Receivables (Type R) take the counterparty name from Customer and
        ' payables (Type P) from Supplier, and both appear in one table named "AccBilling".
        ' CONVERT style 111 formats dates as yyyy/mm/dd.
        SelectBilling = New DataSet
        Dim Sbuf As New StringBuilder
        Dim mySqlDataAdapter As SqlDataAdapter
        Try
            Sbuf.Remove(0, Sbuf.Length)
            Sbuf.Append(" SELECT (CASE Type WHEN 'R' THEN '應收' ELSE '應付' END) AS BillingType,")
            Sbuf.Append(" Type,BillingID,CONVERT(varchar,DueDate,111) DueDate,CONVERT(varchar,PreCashDay,111) PreCashDay,CustomerAttribName as Name,Amount,")
            Sbuf.Append(" BankAttribName,BankAccount.AccountNo,Status,")
            Sbuf.Append(" (CASE Status WHEN '1' THEN '未兌' ELSE '託收' END) AS State")
            Sbuf.Append(" FROM AccBilling ")
            Sbuf.Append(" LEFT  OUTER JOIN Customer ON AccBilling.CustomerID = Customer.CustomerID ")
            Sbuf.Append(" LEFT  OUTER JOIN BankAccount ON AccBilling.AccountID = BankAccount.AccountID ")
            Sbuf.Append(" LEFT  OUTER JOIN Bank  ON BankAccount.BankID = Bank.BankID")
            ' Each half of the UNION joins a different counterparty table, so the R and P rows are
            ' selected separately and then merged; UNION also drops rows that are exact
            ' duplicates.
            Sbuf.Append(" WHERE Type ='R' ")
            ' Exact match only: with accDays = 3 and today 1st of a month, only bills due on the
            ' 4th are returned, not those due earlier.
            Sbuf.Append(" AND DueDate = DATEADD(day, @Days, @Today) ")
            Sbuf.Append(" AND Status Between '1' and '2'")

            Sbuf.Append(" union ")
            Sbuf.Append(" SELECT (CASE Type WHEN 'R' THEN '應收' ELSE '應付' END) AS BillingType,")
            Sbuf.Append(" Type,BillingID,CONVERT(varchar,DueDate,111) DueDate,CONVERT(varchar,PreCashDay,111) PreCashDay,SupplierAttribName as Name,Amount,")
            Sbuf.Append(" BankAttribName,BankAccount.AccountNo,Status,")
            Sbuf.Append(" (CASE Status WHEN '1' THEN '未兌' ELSE '託收' END) AS State")
            Sbuf.Append(" FROM AccBilling ")
            Sbuf.Append(" LEFT  OUTER JOIN Supplier ON AccBilling.SupplierID = Supplier.SupplierID ")
            Sbuf.Append(" LEFT  OUTER JOIN BankAccount ON AccBilling.AccountID = BankAccount.AccountID ")
            Sbuf.Append(" LEFT  OUTER JOIN Bank  ON BankAccount.BankID = Bank.BankID")
            Sbuf.Append(" WHERE Type ='P' ")
            Sbuf.Append(" AND DueDate = DATEADD(day, @Days, @Today) ")
            Sbuf.Append(" AND Status Between '1' and '2'")

            '取系統參數
            mySqlDataAdapter = New SqlDataAdapter(Sbuf.ToString, ConnectionString)
            With mySqlDataAdapter.SelectCommand.Parameters
                ' Date.Today.Date is midnight, so DATEADD yields a time-free date to compare with
                ' DueDate.
                .Add("@Today", SqlDbType.DateTime, 8).Value = Date.Today.Date
                ' The parameter value is converted to Int32 here; a missing or non-numeric value
                ' raises an error that the Catch below reports, and the result is an empty
                ' DataSet.
                .Add("@Days", SqlDbType.Int, 3).Value = CType(objUtility.GetParValue("accDays"), System.Int32)
            End With
            mySqlDataAdapter.Fill(SelectBilling, "AccBilling")
        Catch ex As Exception

            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Function

    ''' <summary>
    ''' Billing list for one direction. Value1 "R" selects receivables and any other value selects
    ''' payables; Value2 is an account ID. The result goes into a table named "AccBilling" with the
    ''' same columns as SelectBilling.
    ''' </summary>
    Public Function CreateDataSet(ByVal Value1 As String, ByVal Value2 As String) As DataSet
        CreateDataSet = New DataSet
        Dim mySqlDataAdapter As SqlDataAdapter
        Dim Sbuf As New StringBuilder
        Try
            Sbuf.Remove(0, Sbuf.Length)
            Select Case Value1
                Case "R"    '應收
                    Sbuf.Append(" SELECT (CASE Type WHEN 'R' THEN '應收' ELSE '應付' END) AS BillingType,")
                    Sbuf.Append(" Type,BillingID,CONVERT(varchar,DueDate,111) DueDate,CONVERT(varchar,PreCashDay,111) PreCashDay,CustomerAttribName as Name,Amount,")
                    Sbuf.Append(" BankAttribName,BankAccount.AccountNo,Status,")
                    Sbuf.Append(" (CASE Status WHEN '1' THEN '未兌' ELSE '託收' END) AS State")
                    Sbuf.Append(" FROM AccBilling ")
                    Sbuf.Append(" LEFT  OUTER JOIN Customer ON AccBilling.CustomerID = Customer.CustomerID ")
                    Sbuf.Append(" LEFT  OUTER JOIN BankAccount ON AccBilling.AccountID = BankAccount.AccountID ")
                    Sbuf.Append(" LEFT  OUTER JOIN Bank  ON BankAccount.BankID = Bank.BankID")
                    Sbuf.Append(" WHERE Type ='R' ")
                    ' For receivables, a non-empty account ID returns the bills with Status '2' on
                    ' that account; an empty one returns every receivable with Status '1',
                    ' whatever its account.
                    If Value2 <> "" Then
                        Sbuf.Append(" AND AccBilling.AccountID = @AccountID ")
                        Sbuf.Append(" AND Status ='2'")
                    Else
                        Sbuf.Append(" AND Status = '1'")
                    End If
                ' Payables are always filtered by account and Status '1'; with Value2 empty, only
                ' rows whose AccountID equals the empty string match.
                Case Else   '應付
                    Sbuf.Append(" SELECT (CASE Type WHEN 'R' THEN '應收' ELSE '應付' END) AS BillingType,")
                    Sbuf.Append(" Type,BillingID,CONVERT(varchar,DueDate,111) DueDate,CONVERT(varchar,PreCashDay,111) PreCashDay,SupplierAttribName as Name,Amount,")
                    Sbuf.Append(" BankAttribName,BankAccount.AccountNo,Status,")
                    Sbuf.Append(" (CASE Status WHEN '1' THEN '未兌' ELSE '託收' END) AS State")
                    Sbuf.Append(" FROM AccBilling ")
                    Sbuf.Append(" LEFT  OUTER JOIN Supplier ON AccBilling.SupplierID = Supplier.SupplierID ")
                    Sbuf.Append(" LEFT  OUTER JOIN BankAccount ON AccBilling.AccountID = BankAccount.AccountID ")
                    Sbuf.Append(" LEFT  OUTER JOIN Bank  ON BankAccount.BankID = Bank.BankID")
                    Sbuf.Append(" WHERE Type ='P' ")
                    Sbuf.Append(" AND AccBilling.AccountID = @AccountID ")
                    Sbuf.Append(" AND Status ='1'")
            End Select

            mySqlDataAdapter = New SqlDataAdapter(Sbuf.ToString, ConnectionString)
            ' Added in every branch even when the SQL does not use it; Nothing becomes an empty
            ' string so the parameter always carries a value.
            mySqlDataAdapter.SelectCommand.Parameters.Add("@AccountID", SqlDbType.NVarChar).Value = If(Value2, "")
            mySqlDataAdapter.Fill(CreateDataSet, "AccBilling")

        Catch ex As Exception

            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Function

    ''' <summary>
    ''' Stores the value in _mStrDataID; there is no getter.
    ''' </summary>
    Public WriteOnly Property DataID() As String
        Set(ByVal Value As String)
            _mStrDataID = Value
        End Set
    End Property

End Class

''' <summary>
''' Sets and reads the identity attached to the current thread, and looks up user names in the Users
''' table.
''' </summary>
Public Class SecUser
    Private _UserName As String

    ''' <summary>
    ''' Attaches a GenericPrincipal with the single role "GenericUser" to the current thread. A
    ''' GenericIdentity with a non-empty name reports IsAuthenticated as True, which the shared
    ''' GetUserName relies on.
    ''' </summary>
    Public Sub SetPrincipal(ByVal name As String)

        Dim myIdentity As New GenericIdentity(name)

        Dim roleString(0) As String
        roleString(0) = "GenericUser"

        Dim newPrincipal As New GenericPrincipal(myIdentity, roleString)

        Thread.CurrentPrincipal = newPrincipal

    End Sub

    ''' <summary>
    ''' Returns the name passed to SetPrincipal on this thread; if no authenticated identity is set,
    ''' for example when the name was empty, it returns "Tester".
    ''' </summary>
    Public Shared Function GetUserName() As String
        If Thread.CurrentPrincipal.Identity.IsAuthenticated Then
            Return Thread.CurrentPrincipal.Identity.Name
        Else
            Return "Tester"
        End If
    End Function

    ''' <summary>
    ''' Looks up UserName for a UserID and opens and closes its own connection. The Finally block
    ''' closes the connection on both success and failure.
    ''' </summary>
    Public Function GetUserName(ByVal userNo As String) As String
        Dim sql As String = "select UserName from Users where UserID=@UserID "
        Dim cn As New SqlClient.SqlConnection(Utility.DefaultConnDBString)
        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        Dim result As String

        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar).Value = If(userNo, "")

        Try
            cn.Open()
            ' When no row matches, ExecuteScalar returns Nothing and ToString throws, so control
            ' goes to the Catch.
            result = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            ' Any failure, including an unknown ID, yields the ID in parentheses, for example
            ' "(A01)" for userNo "A01".
            result = "(" & userNo & ")"
        Finally
            cn.Close()
        End Try

        Return result
    End Function
End Class

'QBoss權限管理
Public Class QBossRegister
    ''' <summary>
    ''' Checks the registration code and company name read from SY150 with
    ''' WSInfo.Resource.CheckValid, and records the outcome as "1" or "0" in the QBossValue registry
    ''' value. There is no error handling, so a registry or check failure reaches the caller.
    ''' </summary>
    Public Sub IsValid()
        Dim strCompanyName As String
        Dim strRegisterCode As String
        Dim sy As New SY150
        Dim rk As RegistryKey

        strCompanyName = sy.CompanyName
        strRegisterCode = sy.RegisterCode

        Dim sn As New WSInfo.Resource

        ' Opens the key for writing and creates it if it is absent, so the SetValue calls below
        ' always have a key to write to.
        rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\QBoss", True)
        If rk Is Nothing Then
            rk = Registry.LocalMachine.CreateSubKey("SOFTWARE\\QBoss")
        End If
        If sn.CheckValid(strRegisterCode, strCompanyName) = False Then
            rk.SetValue("QBossValue", "0")
        Else
            rk.SetValue("QBossValue", "1")
        End If
    End Sub
    '取QBoss權限鍵值
    Public Function GetQBossValue() As String
        Dim rk As RegistryKey
        ' Defaults to "1", so a missing key or a missing value both read as "1".
        Dim QBossValue As String = "1"
        rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\QBoss", True)
        If rk IsNot Nothing Then
            ' CStr turns the stored value, or the default of 1, into a string.
            QBossValue = CStr(rk.GetValue("QBossValue", 1))
        End If
        Return QBossValue
    End Function

End Class


''' <summary>
''' Holds a single shared instance that carries session-wide settings: a name and a date mode.
''' </summary>
Public Class Profile

    Private _name As String
    Private Shared MyProfile As Profile
    Private _GetDateMode As String

    ' 建構式必須是私用的, 這樣其他類別只能經由 GetProfile 取得個體
    ' 而不能經由 New 關鍵字
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the instance on first call and returns that same object on every later call, so a
    ''' value set through one caller is visible to all the others.
    ''' </summary>
    Public Shared Function GetProfile() As Profile
        ' 如果尚未發生個體狀況，則創造一個個體
        If MyProfile Is Nothing Then
            MyProfile = New Profile()
        End If
        ' 傳回唯一可用的個體給呼叫端
        Return MyProfile
    End Function


    ''' <summary>
    ''' Read and write the shared instance's name; the class never sets it itself.
    ''' </summary>
    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            Me._name = Value

        End Set
    End Property

    ''' <summary>
    ''' Plain stored string; the class does not check or interpret its value.
    ''' </summary>
    Public Property GetDateMode() As String
        Get
            Return Me._GetDateMode
        End Get
        Set(ByVal Value As String)
            Me._GetDateMode = Value
        End Set
    End Property
End Class


''' <summary>
''' Loads authorization data through the stored procedure sp_GetAuthorizationData.
''' </summary>
Public Class GetMenu
    Inherits DataObject

    ''' <summary>
    ''' Passes the user number and the runAt value as VarChar(20) parameters and returns the
    ''' procedure's first result set as a DataTable. Unlike SelectData, it catches nothing, so
    ''' database errors reach the caller.
    ''' </summary>
    Public Function CreateDataSet(ByVal currentUserNo As String, ByVal runAt As String) As DataTable
        Dim myConnection As New SqlConnection(ConnectionString)
        Dim myCommand As New SqlCommand
        myCommand.Connection = myConnection
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandText = "sp_GetAuthorizationData"


        With myCommand
            .Parameters.Add(New SqlParameter("@userNo", SqlDbType.VarChar, 20))
            .Parameters(0).Value = currentUserNo

            .Parameters.Add(New SqlParameter("@runat", SqlDbType.VarChar, 20))
            .Parameters(1).Value = runAt
        End With

        Dim mySqlDataAdapter As New SqlDataAdapter
        mySqlDataAdapter.SelectCommand = myCommand
        Dim myDataTable As New DataTable

        ' Fill opens the closed connection itself and closes it again afterwards.
        mySqlDataAdapter.Fill(myDataTable)
        Return myDataTable

    End Function

End Class
