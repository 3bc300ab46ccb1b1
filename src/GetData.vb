' Reads lookup records from SQL Server stored procedures for items, banks, classes, departments,
' customers, suppliers, accounts and billing. Each call opens its own connection from
' ConnectionString and closes it before returning. The Get...Data builders only create a named
' stored-procedure command with one sized parameter. GetDataValue and GetItemValue choose a
' builder, attach a connection, set the command type and read the first row. The ...Value readers
' copy the first row's columns into a fixed-size array, the ...Data2 methods and
' SelectBillingDetail fill DataSets, and RunGetDate_SP returns one scalar from a procedure the
' caller names.
Imports System.Windows.Forms

''' <summary>
''' Declares no fields, and every method builds its own connection and command, so calls share
''' nothing but ConnectionString.
''' </summary>
Public Class GetData
    Inherits DataObject

    Public Function GetDataValue(ByRef strID As String, ByVal strFieldName As String, ByVal strKeyName As String) As String
        Dim sqlcmdItem As SqlClient.SqlCommand = Nothing
        Dim sqlconItem As SqlClient.SqlConnection
        Dim strValue As String = ""
        Dim dtrData As SqlClient.SqlDataReader
        Dim ex As Exception

        '判別功能別 
        Select Case strKeyName
            ' All four item key names run the same sp_GetItemData lookup, so they differ only in
            ' which field the caller then asks for.
            Case "ItemID", "ARItemID", "BLItemID", "PRItemID"
                sqlcmdItem = GetItemData(strID)
            Case "BankID"
                sqlcmdItem = GetBankData(strID)
            Case "FourthClassID"
                sqlcmdItem = GetClassData(strID)
            Case "DepNo"
                sqlcmdItem = GetDepData(strID)
            ' DepName sends the text as @DepName (up to 30 characters) to sp_GetDepID, whereas
            ' DepNo sends a 10-character @DepNo to sp_GetDepData.
            Case "DepName"
                sqlcmdItem = GetDepID(strID)
            Case "CustomerID"
                sqlcmdItem = GetCustomerData(strID)
            Case "SupplierID"
                sqlcmdItem = GetSupplierData(strID)
        End Select

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)

        'Open Connection 
        sqlcmdItem.Connection = sqlconItem
        ' The builders leave CommandType at its default, so it must be set here before execution;
        ' the builders also supply no connection.
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        ' Open sits outside the Try, so a connection failure reaches the caller, while errors in
        ' executing or reading are swallowed below.
        sqlconItem.Open()
        'Execute DataReader 
        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then
                ' Item by name throws when the row has no such column; that lands in the empty
                ' Catch, and the method returns the empty string.
                If Not IsDBNull(dtrData.Item(strFieldName)) Then
                    strValue = CStr(dtrData.Item(strFieldName)).Trim
                End If
            End If
        Catch ex
        End Try

        'Close Connection 
        sqlconItem.Close()

        ' Only the first row is consulted; any further rows are ignored.
        Return strValue
    End Function

    '讀取品號資料
    Public Function GetItemValue(ByRef strID As String) As String()
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim sqlconItem As SqlClient.SqlConnection
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim ex As Exception
        ' Four slots (0 to 3). With a two-column row, slots 0 and 1 get text or "" and slots 2 and
        ' 3 stay Nothing. A fifth column throws inside the Try, which is swallowed, so the first
        ' four slots keep their values.
        Dim strItemValue(3) As String
        ' Reuses the item command builder, so the parameter is @ItemID as NChar 12, exactly as in
        ' GetDataValue.
        sqlcmdItem = GetItemData(strID)
        sqlconItem = New SqlClient.SqlConnection(ConnectionString)

        'Open Connection 
        sqlcmdItem.Connection = sqlconItem
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        sqlconItem.Open()
        'Execute DataReader 
        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strItemValue(intCount) = ""
                    ' Dispatches on the CLR type name of the column. Every branch stores the value
                    ' in its text form, and a NULL leaves the slot as "".
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                ' The number becomes text through Visual Basic's implicit
                                ' conversion under the current culture; a Decimal 12.50 becomes
                                ' "12.50".
                                strItemValue(intCount) = dtrData.Item(intCount)
                            End If
                        Case "Boolean"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetBoolean(intCount))) Then
                                ' A Boolean column is stored as "True" or "False".
                                strItemValue(intCount) = dtrData.Item(intCount)
                            End If
                        Case Else
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strItemValue(intCount) = dtrData.Item(intCount)
                            End If
                    End Select
                Next
            End If
        Catch ex
        End Try

        'Close Connection 
        sqlconItem.Close()

        Return strItemValue
    End Function

    '讀取品號資料
    Public Function GetItemData(ByVal strID As String) As SqlClient.SqlCommand
        ' Builds an unconnected command for sp_GetItemData; the caller supplies the connection and
        ' sets CommandType before executing.
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_GetItemData")
        With sqlcmdItem
            ' With a declared size of 12, an ID longer than 12 characters is cut to 12 when sent.
            .Parameters.Add("@ItemID", SqlDbType.NChar, 12)
            .Parameters("@ItemID").Value = strID
        End With
        Return sqlcmdItem
    End Function

    ' 讀取銀行存款戶資料
    Public Function GetBankData(ByVal strID As String) As SqlClient.SqlCommand
        ' Builds the bank-account lookup command with a 12-character @BankID; GetDataValue runs it
        ' for the BankID key.
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_GetBankData")
        With sqlcmdItem
            .Parameters.Add("@BankID", SqlDbType.NChar, 12)
            .Parameters("@BankID").Value = strID
        End With
        Return sqlcmdItem
    End Function

    ' 讀取分類項目資料
    Public Function GetClassData(ByVal strID As String) As SqlClient.SqlCommand
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_GetClassData")
        With sqlcmdItem
            ' @ClassID holds at most 4 characters. GetClassValue runs the same procedure with the
            ' same parameter but reads every column into an array.
            .Parameters.Add("@ClassID", SqlDbType.NChar, 4)
            .Parameters("@ClassID").Value = strID
        End With
        Return sqlcmdItem
    End Function

    ' 部門編號
    Public Function GetDepData(ByVal strID As String) As SqlClient.SqlCommand
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_GetDepData")
        With sqlcmdItem
            ' Department lookup by a 10-character number; used for the DepNo key.
            .Parameters.Add("@DepNo", SqlDbType.NChar, 10)
            .Parameters("@DepNo").Value = strID
        End With
        Return sqlcmdItem
    End Function

    ' 部門名稱 
    Public Function GetDepID(ByVal strID As String) As SqlClient.SqlCommand
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_GetDepID")
        With sqlcmdItem
            .Parameters.Add("@DepName", SqlDbType.NChar, 30)
            .Parameters("@DepName").Value = strID
        End With
        Return sqlcmdItem
    End Function

    '讀取廠商資料
    Public Function GetSupplierData(ByVal strID As String) As SqlClient.SqlCommand
        ' Supplier lookup with an 8-character @SupplierID; GetDataValue uses it for the SupplierID
        ' key.
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_INVGetSupplierData")


        With sqlcmdItem
            .Parameters.Add("@SupplierID", SqlDbType.NChar, 8)
            .Parameters("@SupplierID").Value = strID
        End With
        Return sqlcmdItem
    End Function

    '讀取廠商資料
    Public Function GetSupplierData2(ByVal strUnifyNo As String) As DataSet
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        ' Unlike the Get...Data builders, this command is created already bound to its own
        ' connection.
        sqlcmdItem = New SqlClient.SqlCommand("sp_INVGetSupplierData_2", sqlconItem)
        Dim sqladpItem As New SqlClient.SqlDataAdapter(sqlcmdItem)
        Dim dtsItem As New DataSet

        ' The connection is opened before Fill, so the adapter leaves it open and the Finally
        ' below closes it.
        sqlconItem.Open()
        sqlcmdItem.CommandType = CommandType.StoredProcedure

        ' @UnifyNo is NVarChar of size 8, so at most 8 characters are sent.
        sqlcmdItem.Parameters.Add("@UnifyNo", SqlDbType.NVarChar, 8)
        sqlcmdItem.Parameters("@UnifyNo").Value = strUnifyNo
        ' Database errors reach the caller; the connection is closed either way.
        Try
            sqladpItem.Fill(dtsItem)
        Finally
            sqlconItem.Close()
        End Try

        ' Each result set of the procedure becomes one table of the DataSet, named Table, Table1
        ' and so on.
        Return dtsItem
    End Function

    '讀取客戶資料
    Public Function GetCustomerData(ByVal strID As String) As SqlClient.SqlCommand
        ' Customer lookup with an 8-character @CustomerID; GetDataValue uses it for the CustomerID
        ' key.
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_INVGetCustomerData")
        With sqlcmdItem
            .Parameters.Add("@CustomerID", SqlDbType.NChar, 8)
            .Parameters("@CustomerID").Value = strID
        End With
        Return sqlcmdItem
    End Function

    '讀取客戶資料
    Public Function GetCustomerData2(ByVal strUnifyNo As String) As DataSet
        ' Same flow as GetSupplierData2 but against sp_INVGetCustomerData_2. Open and Fill
        ' failures both reach the caller, and the Finally still closes the connection.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_INVGetCustomerData_2", sqlconItem)
        Dim sqladpItem As New SqlClient.SqlDataAdapter(sqlcmdItem)
        Dim dtsItem As New DataSet

        sqlconItem.Open()
        sqlcmdItem.CommandType = CommandType.StoredProcedure

        sqlcmdItem.Parameters.Add("@UnifyNo", SqlDbType.NVarChar, 8)
        sqlcmdItem.Parameters("@UnifyNo").Value = strUnifyNo
        Try
            sqladpItem.Fill(dtsItem)
        Finally
            sqlconItem.Close()
        End Try

        Return dtsItem
    End Function

    '自動拋轉
    Public Function RunGetDate_SP(ByVal strMinMax As String, ByVal strStoreProcedureName As String) As String
        ' Runs the procedure the caller names with one @MinMax text argument and returns the first
        ' column of the first row as text. When there is no row, or execution fails, the result is
        ' Nothing, the unassigned function name's value.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand(strStoreProcedureName, sqlconItem)

        sqlconItem.Open()
        sqlcmdItem.CommandType = CommandType.StoredProcedure

        ' @MinMax is NVarChar 10, so every procedure passed in must accept that one parameter.
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@MinMax", SqlDbType.NVarChar, 10))
        sqlcmdItem.Parameters("@MinMax").Value = strMinMax

        Try
            ' Assigning to the function name sets the return value, and the scalar Object is
            ' converted to String implicitly.
            RunGetDate_SP = sqlcmdItem.ExecuteScalar()
        Catch ex As Exception

        End Try

        ' Open is outside the Try, so only a connection failure reaches the caller.
        sqlconItem.Close()

    End Function

    '讀取年初分錄科目總金額
    Public Function GetStartAccountAMT() As Decimal()
        ' Runs sp_GetStartAccountAMT with no parameters and returns up to three amounts from its
        ' first row. When there is no row, all three stay 0, the Decimal default.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        ' There are three slots (0 to 2). Unlike the text readers nothing is caught, so a read
        ' error or a fourth column reaches the caller after the connection is closed.
        Dim dclTotalAMT(2) As Decimal

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetStartAccountAMT", sqlconItem)
        sqlconItem.Open()
        sqlcmdItem.CommandType = CommandType.StoredProcedure

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then
                For intCount = 0 To dtrData.FieldCount - 1
                    ' Resets the slot so that a NULL column reads as 0.
                    dclTotalAMT(intCount) = 0
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                dclTotalAMT(intCount) = dtrData.Item(intCount)
                            End If
                        Case Else
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                ' Non-numeric columns are converted implicitly to Decimal, so text
                                ' such as "1200" becomes 1200. Text that cannot convert throws out
                                ' to the caller.
                                dclTotalAMT(intCount) = dtrData.Item(intCount)
                            End If
                    End Select
                Next
            End If
        Finally
            sqlconItem.Close()
        End Try
        Return dclTotalAMT
    End Function

    '讀取會科資料
    Public Function GetAccountValue(ByRef strID As String) As String()
        ' Reads the first row for one account ID into five text slots (0 to 4). Errors are
        ' swallowed, so a failure returns whatever was filled before it.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim strValue(4) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetAccountValue", sqlconItem)
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        ' @AccountID is NVarChar 10. GetAccountItemValue sends the same parameter to a different
        ' procedure and keeps only four slots.
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@AccountID", SqlDbType.NVarChar, 10))
        sqlcmdItem.Parameters("@AccountID").Value = strID

        ' Opened only after the command is fully built. Open sits before the Try, so a connection
        ' failure still reaches the caller.
        sqlconItem.Open()

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    ' Slots for columns that exist start as "" so NULLs read as empty. Slots past
                    ' the last column stay Nothing.
                    strValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                        Case Else
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        End Try

        sqlconItem.Close()

        Return strValue
    End Function

    '讀取客戶項目資料
    Public Function GetCustomerItemValue(ByRef strID As String) As String()
        ' Reads up to four columns (slots 0 to 3) of the first customer row. A fifth column
        ' throws, and the empty Catch keeps the first four.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim strValue(3) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetCustomerItemValue", sqlconItem)
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        ' @CustomerID is VarChar here, unlike the NChar in GetCustomerData, so the value is sent
        ' as non-Unicode text of at most 8 characters.
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@CustomerID", SqlDbType.VarChar, 8))
        sqlcmdItem.Parameters("@CustomerID").Value = strID

        sqlconItem.Open()

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                        Case Else
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        End Try

        sqlconItem.Close()

        Return strValue
    End Function

    '讀取廠商項目資料
    Public Function GetSupplierItemValue(ByRef strID As String) As String()
        ' Reads up to four columns (slots 0 to 3) of the first supplier row. Errors are silently
        ' swallowed, as in the customer reader.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim strValue(3) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetSupplierItemValue", sqlconItem)
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        ' @SupplierID is NVarChar 8, so at most 8 characters are sent.
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@SupplierID", SqlDbType.NVarChar, 8))
        sqlcmdItem.Parameters("@SupplierID").Value = strID

        sqlconItem.Open()

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                        Case Else
                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        End Try

        sqlconItem.Close()

        Return strValue
    End Function

    '讀取科目項目資料
    Public Function GetAccountItemValue(ByRef strID As String) As String()
        ' Reads up to four columns (slots 0 to 3) of the first row from sp_GetAccountItemValue.
        ' Errors are silently swallowed.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim strValue(3) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetAccountItemValue", sqlconItem)
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@AccountID", SqlDbType.NVarChar, 10))
        sqlcmdItem.Parameters("@AccountID").Value = strID

        sqlconItem.Open()

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)

                            End If
                        Case Else

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)

                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        End Try

        sqlconItem.Close()

        Return strValue
    End Function

    '讀取發票資料資料
    Public Function SelectBillingDetail(ByVal strType As String, ByVal strID As String, ByVal strKind As String) As DataSet
        ' Fills a DataSet from sp_SelectBillingDetail. On a Fill error the DataSet comes back
        ' empty or partly filled instead of raising, while an Open failure still reaches the
        ' caller.
        Dim sqlconItem As New SqlClient.SqlConnection(ConnectionString)
        Dim sqlcmdItem As New SqlClient.SqlCommand("sp_SelectBillingDetail", sqlconItem)
        Dim sqladpItem As New SqlClient.SqlDataAdapter(sqlcmdItem)
        Dim dtsItem As New DataSet

        sqlconItem.Open()
        With sqlcmdItem
            .CommandType = CommandType.StoredProcedure
            ' Add(name, value) infers the SQL type from the String value, so these three
            ' parameters carry no declared size.
            .Parameters.Add("@BillingType", strType)
            .Parameters.Add("@BillingID", strID)
            .Parameters.Add("@Kind", strKind)
            Try
                sqladpItem.Fill(dtsItem)
            Catch ex As Exception
            End Try
        End With
        sqlconItem.Close()

        Return dtsItem
    End Function

    '讀取發票項目資料
    Public Function GetBillingValue(ByRef strType As String, ByRef strID As String) As String()
        ' Reads up to eight columns (slots 0 to 7) of the first billing row. An error during
        ' execution or reading is shown to the user in a warning box, and the partly filled array
        ' is still returned.
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim intCount As Integer
        Dim strTypeName As String
        Dim dtrData As SqlClient.SqlDataReader
        Dim strValue(7) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetBillingValue", sqlconItem)
        sqlcmdItem.CommandType = CommandType.StoredProcedure
        ' @Type is VarChar of size 1, so only the first character of strType is sent. For example,
        ' "AB" arrives as "A".
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@Type", SqlDbType.VarChar, 1))
        sqlcmdItem.Parameters.Add(New SqlClient.SqlParameter("@BillingID", SqlDbType.NVarChar, 12))
        sqlcmdItem.Parameters("@Type").Value = strType
        sqlcmdItem.Parameters("@BillingID").Value = strID

        sqlconItem.Open()

        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)

                            End If
                        Case Else

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strValue(intCount) = dtrData.Item(intCount)

                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            ' Unlike the silent readers, this reports the failure to the user, then falls through
            ' to close the connection and return.
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        sqlconItem.Close()

        Return strValue
    End Function

    ''' <summary>
    ''' Runs sp_GetClassData for one class ID and returns up to five columns (slots 0 to 4) of its
    ''' first row. Any error shows a warning box and returns what was filled before it.
    ''' </summary>
    Public Function GetClassValue(ByRef strID As String) As String()
        Dim sqlconItem As SqlClient.SqlConnection
        Dim sqlcmdItem As SqlClient.SqlCommand
        Dim dtrData As SqlClient.SqlDataReader
        Dim intCount As Integer
        Dim ex As Exception
        Dim strTypeName As String
        Dim strClassValue(4) As String

        sqlconItem = New SqlClient.SqlConnection(ConnectionString)
        sqlcmdItem = New SqlClient.SqlCommand("sp_GetClassData", sqlconItem)

        With sqlcmdItem
            .CommandType = CommandType.StoredProcedure
            ' Same 4-character @ClassID as GetClassData, but this method builds its own connected
            ' command instead of calling that builder.
            .Parameters.Add("@ClassID", SqlDbType.NChar, 4)
            .Parameters("@ClassID").Value = strID
        End With

        'Open Connection 
        sqlconItem.Open()

        'Execute DataReader 
        Try
            dtrData = sqlcmdItem.ExecuteReader()
            If dtrData.Read Then

                For intCount = 0 To dtrData.FieldCount - 1
                    strClassValue(intCount) = ""
                    strTypeName = dtrData.GetFieldType(intCount).Name
                    Select Case strTypeName
                        Case "Decimal", "Double", "Single"

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strClassValue(intCount) = dtrData.Item(intCount)

                            End If
                        Case Else

                            If Not (dtrData.IsDBNull(intCount)) AndAlso Not (IsNothing(dtrData.GetValue(intCount))) Then
                                strClassValue(intCount) = dtrData.Item(intCount)

                            End If
                    End Select
                Next
            End If
        Catch ex
            ' The message box runs inside the Catch, so the connection closes only after the user
            ' dismisses it.
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        'Close Connection 
        sqlconItem.Close()

        Return strClassValue
    End Function
End Class
