' Settings (AccParameter, SetParameter), registration (SY150), pick lists (SelectData) and lookups (GetData).
Public Class SettingsLookupTests

    ' Rows every lookup test reads: a class under the shipped 615, two items, two departments, customers, suppliers,
    ' a bank and its account, record groups, a user and a module.
    Private Shared Sub AddLookupRows()
        ' INSERT IGNORE lets every test call this again without duplicate-key failures, and no
        ' test deletes these rows, so they stay for later tests. The rows carry the cases the
        ' lookups assert: 6111001 has a NULL English name and AccTorF 1 while 6111002 has AccTorF
        ' 0, C7002's short name has trailing spaces, both customers share unified number 77770001,
        ' and both suppliers share 77770002.
        Exec("INSERT IGNORE INTO AccFourthClass VALUES ('6111', '庫存現金', 'Cash', '615');" &
             "INSERT IGNORE INTO AccItem (ItemID, ItemChineseName, ItemEnglishName, AccTorF, FourthClassID) VALUES " &
             "('6111001', '零用金', NULL, 1, '6111'), ('6111002', '週轉金', 'Fund', 0, '6111');" &
             "INSERT IGNORE INTO Department VALUES ('L71', '研發部'), ('L72', '稽核部');" &
             "INSERT IGNORE INTO Customer (CustomerID, CustomerAttribName, CustomerName, InvoiceNo, ARItemID, BLItemID, PRItemID) VALUES " &
             "('C7001', '甲客', '甲客戶公司', '77770001', '6111001', '6111002', NULL), ('C7002', '乙客   ', '乙客戶公司', '77770001', NULL, NULL, NULL);" &
             "INSERT IGNORE INTO Supplier (SupplierID, SupplierAttribName, SupplierName, InvoiceNo, ARItemID, BLItemID, PRItemID) VALUES " &
             "('S7001', '丙商', '丙廠商公司', '77770002', NULL, '6111002', '6111001'), ('S7002', '丁商', '丁廠商公司', '77770002', NULL, NULL, NULL);" &
             "INSERT IGNORE INTO Bank VALUES ('B7001', '七銀', '第七銀行');" &
             "INSERT IGNORE INTO BankAccount (AccountID, BankID, AccountNo, ItemID, EndBalance) VALUES ('K7001', 'B7001', '700-123', '6111001', 1234.50);" &
             "INSERT IGNORE INTO AccRecord VALUES ('6R01', '收款', '1'), ('6R02', '付款', '2');" &
             "INSERT IGNORE INTO Users (UserID, UserName, PasswordCode) VALUES ('L7U01', '七號使用者', 'pw');" &
             "INSERT IGNORE INTO Modules VALUES ('L7M', '七號模組', '9')")
    End Sub

    ' Runs action with voucher 6V001 (one line) and the opening line of 6111001 at L71, then removes them.
    Private Shared Sub WithVoucher(ByVal action As Action)
        ' The lookup rows are added outside the Try, so only the voucher rows below are removed
        ' when the action ends.
        AddLookupRows()
        Try
            ' The voucher is type '3' with amount 75.5, and its single detail line and the
            ' AccItemDetail row make both detail tables non-empty while the action runs.
            Exec("INSERT INTO AccVoucher (VoucherID, VoucherType, Amount) VALUES ('6V001', '3', 75.5);" &
                 "INSERT INTO AccVoucherDetail (VoucherID, SEQ, ItemID, DepNo, DAmount) VALUES ('6V001', 1, '6111001', 'L71', 75.5);" &
                 "INSERT INTO AccItemDetail (ItemID, DepNo) VALUES ('6111001', 'L71')")
            ' The action runs only after all three inserts succeed; if one fails, the Finally
            ' still clears whatever was written.
            action()
        Finally
            ' Detail rows go before their voucher. Only the AccItemDetail row for 6111001 at L71
            ' is removed, so other item details in the table are left alone.
            Exec("DELETE FROM AccVoucherDetail WHERE VoucherID = '6V001'; DELETE FROM AccVoucher WHERE VoucherID = '6V001';" &
                 "DELETE FROM AccItemDetail WHERE ItemID = '6111001' AND DepNo = 'L71'")
        End Try
    End Sub

    ' Settings are global: puts every acc…/com… value back and removes those the action added.
    Private Shared Sub KeepingSettings(ByVal action As Action)
        ' One query serves both the snapshot and the later re-read, so the set compared at the end
        ' is the same set that was saved.
        Const SettingsQuery As String = "SELECT ParName, ParValue FROM SetParameter WHERE ParName LIKE 'acc%' OR ParName LIKE 'com%'"
        ' The snapshot is taken before the action runs, so it holds the values that the Finally
        ' block writes back.
        Dim old As DataTable = Table(SettingsQuery)
        Try
            action()
        Finally
            ' REPLACE both overwrites a changed value and re-creates a row the action deleted.
            ' DBNull is passed through as is, so a value that was NULL is written back as NULL.
            For Each r As DataRow In old.Rows
                Exec("REPLACE INTO SetParameter (ParName, ParValue) VALUES (@p0, @p1)", r(0), r(1))
            Next
            ' Any acc/com name now present but missing from the snapshot was created by the
            ' action, so it is deleted to leave the same set of names as before.
            For Each r As DataRow In Table(SettingsQuery).Rows
                If old.Select("ParName = '" & CStr(r(0)) & "'").Length = 0 Then Exec("DELETE FROM SetParameter WHERE ParName = @p0", r(0))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw stored value: DBNull when the row holds NULL, and Nothing when there is no
    ''' row, because ExecuteScalar returns null for an empty result.
    ''' </summary>
    Private Shared Function Stored(ByVal name As String) As Object
        Return Scalar("SELECT ParValue FROM SetParameter WHERE ParName = @p0", name)
    End Function

    ''' <summary>
    ''' Writes ten accounting settings through AccParameter, then reads them back three ways: by
    ''' name through Utility.GetParValue, as columns of the AccParm table, and through
    ''' GetCompanyData.
    ''' </summary>
    <Fact>
    Public Sub AccountingSettingsAreWrittenAndReadBack()
        KeepingSettings(
            Sub()
                ' The values line up by position with the setting names and the AccParm columns
                ' below. For example, values(5) "6111001" must come back both from acc1111 and
                ' from column a1111.
                Dim values() As String = {"W", "YYMM00000000", "2031", "07", "USD", "6111001", "6111002", "3352", "3353", "2030"}
                Dim acc As New ACCDAL.AccParameter With {.DateStyle = values(0), .VouEncode = values(1), .Year = values(2),
                    .Mon = values(3), .Cur = values(4), .a1111 = values(5), .a3351 = values(6), .a3352 = values(7), .a3353 = values(8), .Start = values(9)}
                ' The update reports success through its returned message, so the test compares
                ' that text.
                Assert.Equal("更新成功!!", acc.UpdateSetParameter())

                Dim util As New ACCDAL.Utility
                Dim names() As String = {"accDateStyle", "accVouEncode", "accYear", "accMon", "accCur", "acc1111", "acc3351", "acc3352", "acc3353", "accStart"}
                ' Each name is looked up separately, in the same order as values, so a value
                ' written to the wrong name fails at its position.
                Assert.Equal(values, names.Select(Function(n) util.GetParValue(n)).ToArray)
                Dim row As DataRow = New ACCDAL.AccParameter().CreateDataset().Tables("AccParm").Rows(0)
                Dim columns() As String = {"DateStyle", "VouEncode", "Year", "Mon", "Cur", "a1111", "a3351", "a3352", "a3353", "Start"}
                Assert.Equal(values, columns.Select(Function(c) CStr(row(c))).ToArray)
                ' CloseDate is not set by this test, so it is compared with whatever is stored.
                ' Convert.ToString turns both DBNull and Nothing into "", so a missing value and a
                ' NULL value compare equal.
                Assert.Equal(Convert.ToString(Stored("accCloseDate")), Convert.ToString(row("CloseDate")))
                ' GetCompanyData takes the full stored name, including its prefix.
                Assert.Equal("2031", acc.GetCompanyData("accYear"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Checks that UpdateSingleParameter on AccParameter writes comZendeFenString as NULL, both
    ''' when the row is missing and when it already holds a value.
    ''' </summary>
    <Fact>
    Public Sub SingleAccountingParameterIsStoredAsNull()
        KeepingSettings(
            Sub()
                Dim acc As New ACCDAL.AccParameter
                ' Removing the row first means the first update has to create it; the count below
                ' then requires exactly one NULL row, not a duplicate.
                Exec("DELETE FROM SetParameter WHERE ParName = 'comZendeFenString'")
                Assert.Equal("更新成功!!", acc.UpdateSingleParameter())
                Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM SetParameter WHERE ParName = 'comZendeFenString' AND ParValue IS NULL")))

                ' A non-NULL value is planted so the second update must overwrite an existing row
                ' rather than only insert a missing one.
                Exec("UPDATE SetParameter SET ParValue = 'old' WHERE ParName = 'comZendeFenString'")
                Assert.Equal("old", acc.GetCompanyData("comZendeFenString"))
                Assert.Equal("更新成功!!", acc.UpdateSingleParameter())
                Assert.Equal(DBNull.Value, Stored("comZendeFenString"))
                ' GetCompanyData returns "" both for a NULL value and for a name that has no row
                ' at all.
                Assert.Equal("", acc.GetCompanyData("comZendeFenString"))
                Assert.Equal("", acc.GetCompanyData("comNoSuchName"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs without KeepingSettings because it changes no settings. Every expectation is built from
    ''' the current row counts, so rows left by other tests do not break it.
    ''' </summary>
    <Fact>
    Public Sub DetailChecksAndVoucherCountFollowTheRows()
        Dim acc As New ACCDAL.AccParameter
        Dim sy As New ACCDAL.SY150
        ' The table name is joined into the SQL text, so only the fixed table names below are
        ' passed in.
        Dim count = Function(t As String) CInt(Scalar("SELECT COUNT(*) FROM " & t))
        Dim vouchers As Integer = count("AccVoucher")
        ' DataCount is expected to equal the plain row count of AccVoucher.
        Assert.Equal(vouchers, sy.DataCount())
        ' CheckItemDetail and CheckVouDetail are expected to return True only when their table is
        ' empty.
        Assert.Equal(count("AccItemDetail") = 0, acc.CheckItemDetail())
        Assert.Equal(count("AccVoucherDetail") = 0, acc.CheckVouDetail())
        WithVoucher(
            Sub()
                ' WithVoucher adds exactly one voucher and one row to each detail table, so the
                ' count rises by one and both checks turn False.
                Assert.Equal(vouchers + 1, sy.DataCount())
                Assert.False(acc.CheckItemDetail())
                Assert.False(acc.CheckVouDetail())
            End Sub)
        ' After WithVoucher's cleanup, all three results must match their values from before.
        Assert.Equal(vouchers, sy.DataCount())
        Assert.Equal(count("AccItemDetail") = 0, acc.CheckItemDetail())
        Assert.Equal(count("AccVoucherDetail") = 0, acc.CheckVouDetail())
    End Sub

    ''' <summary>
    ''' Writes eleven company settings through SetParameter, then reloads them as the CompanyData
    ''' table and through GetCompanyData.
    ''' </summary>
    <Fact>
    Public Sub CompanySettingsAreWrittenAndReloaded()
        KeepingSettings(
            Sub()
                Dim p As New ACCDAL.SetParameter With {.UnifyNo = "77770003", .AttribName = "七公司", .Address = "台北市七路7號",
                    .TaxNo = "T7", .Tel = "02-7777", .Fax = "02-7778", .IndustryID = "I7", .Boss = "老七", .Email = "q@7.example",
                    .Site = "www.7.example", .UseHyperWeb = "1"}
                ' A success message is returned rather than an exception thrown.
                Assert.Equal("更新成功!!", p.UpdateSetParameter())
                Dim row As DataRow = New ACCDAL.SetParameter().CreateDataset().Tables("CompanyData").Rows(0)
                ' The eleven expected values line up by position with the eleven column names.
                Assert.Equal(New String() {"77770003", "七公司", "台北市七路7號", "T7", "02-7777", "02-7778", "I7", "老七", "q@7.example", "www.7.example", "1"},
                             {"UnifyNo", "AttribName", "Address", "TaxNo", "Tel", "Fax", "IndustryID", "Boss", "Email", "Site", "UseHyperWeb"}.Select(Function(c) CStr(row(c))).ToArray)
                ' This test does not set RegisterCode, so the column must match the stored
                ' comRegisterCode. Convert.ToString on both sides turns NULL and a missing value
                ' into "".
                Assert.Equal(Convert.ToString(Stored("comRegisterCode")), Convert.ToString(row("RegisterCode")))
                Assert.Equal("七公司", p.GetCompanyData("comAttribName"))

                ' Every property of q is assigned "x" (UseHyperWeb "0"). The assertions that
                ' follow expect the stored values back, so these getters read the settings table
                ' and ignore the assigned value.
                Dim q As New ACCDAL.SetParameter With {.CompanyName = "x", .Address = "x", .Tel = "x", .Fax = "x", .UseHyperWeb = "0", .HyperWebString = "x"}
                Assert.Equal(Convert.ToString(Stored("comCompanyName")), q.CompanyName)
                ' Address, Tel, Fax and UseHyperWeb come back as p wrote them, so UseHyperWeb is
                ' "1" even though q was given "0".
                Assert.Equal(New String() {"台北市七路7號", "02-7777", "02-7778", "1"}, {q.Address, q.Tel, q.Fax, q.UseHyperWeb})
                Assert.Equal(Convert.ToString(Stored("comHyperWebString")), q.HyperWebString)
            End Sub)
    End Sub

    ''' <summary>
    ''' Saves a HyperWebString, then checks that UseHyperWeb reads as "0" when its stored value is
    ''' empty or NULL.
    ''' </summary>
    <Fact>
    Public Sub HyperWebSettingsAndTheEmptySwitch()
        KeepingSettings(
            Sub()
                Dim p As New ACCDAL.SetParameter With {.HyperWebString = "http://7.example/?id="}
                ' On SetParameter, UpdateSingleParameter is the call that stores HyperWebString; a
                ' fresh instance then reads the same text back.
                Assert.Equal("更新成功!!", p.UpdateSingleParameter())
                Assert.Equal("http://7.example/?id=", New ACCDAL.SetParameter().HyperWebString)
                ' p's UseHyperWeb was never assigned, so each read reflects the stored value at
                ' that moment. Both '' here and NULL below must read as "0".
                Exec("UPDATE SetParameter SET ParValue = '' WHERE ParName = 'comUseHyperWeb'")
                Assert.Equal("0", p.UseHyperWeb)
                Exec("UPDATE SetParameter SET ParValue = NULL WHERE ParName = 'comUseHyperWeb'")
                Assert.Equal("0", p.UseHyperWeb)
            End Sub)
    End Sub

    ''' <summary>
    ''' Checks that UpdateRegisterData2 stores the company name and code without validating them,
    ''' while UpdateRegisterData refuses every code tried and CheckRegisterCode is False.
    ''' </summary>
    <Fact>
    Public Sub RegistrationStoresNameAndCodeButRefusesEveryCode()
        KeepingSettings(
            Sub()
                Dim sy As New ACCDAL.SY150 With {.CompanyName = "七號測試公司", .RegisterCode = "ABC1234567"}
                ' UpdateRegisterData2 reports success even though CheckRegisterCode below rejects
                ' the code it stored.
                Assert.Equal("儲存成功!!", sy.UpdateRegisterData2())
                Dim back As New ACCDAL.SY150
                Assert.Equal("七號測試公司", back.CompanyName)
                Assert.Equal("ABC1234567", back.RegisterCode)
                ' A code that reads back exactly as stored still fails CheckRegisterCode.
                Assert.False(back.CheckRegisterCode())

                ' Each of the three codes is refused, including the one stored just above.
                For Each code As String In {"", "ABC1234567", "0000000000"}
                    Dim other As New ACCDAL.SY150 With {.CompanyName = "別家公司", .RegisterCode = code}
                    Assert.Equal("授權碼無效!!", other.UpdateRegisterData())
                Next
                ' The refusals leave the stored name and code unchanged, so UpdateRegisterData
                ' writes nothing when it refuses.
                Assert.Equal("七號測試公司", Stored("comCompanyName"))
                Assert.Equal("ABC1234567", Stored("comRegisterCode"))

                ' An empty company name is accepted. back, created earlier, then reads "", so
                ' CompanyName reads the stored value on each access.
                Dim blank As New ACCDAL.SY150 With {.CompanyName = "", .RegisterCode = "ABC1234567"}
                Assert.Equal("儲存成功!!", blank.UpdateRegisterData2())
                Assert.Equal("", back.CompanyName)
                Assert.False(back.CheckRegisterCode())
            End Sub)
    End Sub

    ''' <summary>
    ''' For each key SelectData accepts, the pick list built by CreateDataSet must contain the rows
    ''' added by AddLookupRows and WithVoucher.
    ''' </summary>
    <Fact>
    Public Sub PickListsForEachKey()
        WithVoucher(
            Sub()
                Dim sd As New ACCDAL.SelectData
                ' Builds the key's DataSet, takes the named table, and filters on its first
                ' column. SingleOrDefault gives Nothing when the id is absent and throws if the id
                ' appears twice.
                Dim pick = Function(key As String, table As String, id As String) As DataRow
                               Dim t As DataTable = sd.CreateDataSet(key).Tables(table)
                               Return t.Select(t.Columns(0).ColumnName & " = '" & id & "'").SingleOrDefault()
                           End Function
                Assert.Equal("庫存現金", pick("ClassID", "AccFourthClass", "6111")("FourthClassChineseName"))
                Assert.Equal("研發部", pick("DepNo", "Department", "L71")("DepName"))
                Assert.Equal("週轉金", pick("ItemID", "AccItem", "6111002")("ItemChineseName"))
                ' ItemID lists 6111002 but ItemID1 lists only 6111001; the two rows differ in
                ' AccTorF (1 against 0) and in their English name.
                Assert.Equal("零用金", pick("ItemID1", "AccItem", "6111001")("ItemChineseName"))
                Assert.Null(pick("ItemID1", "AccItem", "6111002"))
                Assert.Equal("甲客", pick("CustomerID", "Customer", "C7001")("CustomerAttribName"))
                Assert.Equal("丙商", pick("SupplierID", "Supplier", "S7001")("SupplierAttribName"))
                Assert.Equal("第七銀行", pick("BankID", "Bank", "B7001")("BankName"))
                ' The Type column is a label derived from AccRecord's third value: '1' and '2'
                ' give the two different labels asserted here.
                Assert.Equal("現金收入", pick("RecordID", "AccRecord", "6R01")("Type"))
                Assert.Equal("現金支出", pick("RecordID", "AccRecord", "6R02")("Type"))
                Dim account As DataRow = pick("AccountID", "BankAccount", "K7001")
                ' The account row also carries BankName from its bank, and EndBalance comes back
                ' as the Decimal 1234.5.
                Assert.Equal(New Object() {"B7001", "第七銀行", "700-123", 1234.5D}, {account("BankID"), account("BankName"), account("AccountNo"), account("EndBalance")})
                Dim voucher As DataRow = pick("VoucherID", "AccVoucher", "6V001")
                ' Amount is the Decimal 75.5, and Type is the label for VoucherType '3'.
                Assert.Equal(New Object() {75.5D, "轉帳傳票"}, {voucher("Amount"), voucher("Type")})
                Assert.Equal("七號使用者", pick("UserID", "Users", "L7U01")("UserName"))
                Assert.Equal("七號模組", pick("ModuleID", "Modules", "L7M")("ModuleName"))

                Dim none As DataSet = Nothing
                ' An unknown key shows one message box, and CreateDataSet still returns a DataSet,
                ' which has no tables. none is assigned inside the lambda so it can be read
                ' afterwards.
                Assert.Equal(1, ClosingMessageBoxes(Sub() none = sd.CreateDataSet("NoSuchKey")))
                Assert.Equal(0, none.Tables.Count)
            End Sub)
    End Sub

    ''' <summary>
    ''' GetDataValue takes a key value, the column to return, and the name of the key column; this
    ''' checks each key name it accepts, a reverse lookup, and the "" results.
    ''' </summary>
    <Fact>
    Public Sub DataValueForEachKey()
        AddLookupRows()
        Dim gd As New ACCDAL.GetData
        ' All four key names resolve against AccItem by item id, so each returns the same item
        ' name.
        For Each key As String In {"ItemID", "ARItemID", "BLItemID", "PRItemID"}
            Assert.Equal("零用金", gd.GetDataValue("6111001", "ItemChineseName", key))
        Next
        Assert.Equal("第七銀行", gd.GetDataValue("B7001", "BankName", "BankID"))
        ' 6111 belongs to third class 615, so the name returned is the third class name, not the
        ' fourth class's own name.
        Assert.Equal("推銷費用", gd.GetDataValue("6111", "ThirdClassChineseName", "FourthClassID"))
        Assert.Equal("研發部", gd.GetDataValue("L71", "DepName", "DepNo"))
        ' The key column can be a name column: the lookup goes from DepName to DepNo.
        Assert.Equal("L72", gd.GetDataValue("稽核部", "DepNo", "DepName"))
        Assert.Equal("甲客戶公司", gd.GetDataValue("C7001", "CustomerName", "CustomerID"))
        ' The stored short name has trailing spaces, and the result is expected to be trimmed.
        Assert.Equal("乙客", gd.GetDataValue("C7002", "CustomerAttribName", "CustomerID"))
        Assert.Equal("丙廠商公司", gd.GetDataValue("S7001", "SupplierName", "SupplierID"))
        ' A missing row, a NULL value and an unknown column all give "".
        Assert.Equal("", gd.GetDataValue("6111009", "ItemChineseName", "ItemID"))
        Assert.Equal("", gd.GetDataValue("6111001", "ItemEnglishName", "ItemID"))
        Assert.Equal("", gd.GetDataValue("6111001", "NoSuchColumn", "ItemID"))
    End Sub

    ''' <summary>
    ''' Each Get…Value call returns a fixed-order string array for one id. Unknown ids give arrays
    ''' whose elements are all Nothing, not "" as GetDataValue returns.
    ''' </summary>
    <Fact>
    Public Sub ValueArraysOfItemsClassesAccountsCustomersAndSuppliers()
        AddLookupRows()
        Dim gd As New ACCDAL.GetData
        ' The NULL English name becomes "" and AccTorF 1 becomes "True".
        Assert.Equal(New String() {"6111001", "零用金", "", "True"}, gd.GetItemValue("6111001"))
        ' The fifth element is the name of third class 615, the parent of the fourth class.
        Assert.Equal(New String() {"6111", "庫存現金", "Cash", "615", "推銷費用"}, gd.GetClassValue("6111"))
        ' The balance is formatted with two decimals, so 1234.50 comes back as
        ' 1234.5D.ToString("0.00") in the current culture.
        Assert.Equal(New String() {"B7001", "七銀", "700-123", "6111001", 1234.5D.ToString("0.00")}, gd.GetAccountValue("K7001"))
        ' Item id, item name, account number and the bank's short name, in that order.
        Assert.Equal(New String() {"6111001", "零用金", "700-123", "七銀"}, gd.GetAccountItemValue("K7001"))
        ' Order is AR, BL, PR item, then short name; C7001's NULL PRItemID becomes "".
        Assert.Equal(New String() {"6111001", "6111002", "", "甲客"}, gd.GetCustomerItemValue("C7001"))
        Assert.Equal(New String() {"", "6111002", "6111001", "丙商"}, gd.GetSupplierItemValue("S7001"))
        Assert.All(gd.GetItemValue("6111009"), Sub(v) Assert.Null(v))
        Assert.All(gd.GetClassValue("6119"), Sub(v) Assert.Null(v))
        Assert.All(gd.GetAccountValue("K7009"), Sub(v) Assert.Null(v))
        Assert.All(gd.GetAccountItemValue("K7009"), Sub(v) Assert.Null(v))
        Assert.All(gd.GetCustomerItemValue("C7009"), Sub(v) Assert.Null(v))
        Assert.All(gd.GetSupplierItemValue("S7009"), Sub(v) Assert.Null(v))
    End Sub

    ''' <summary>
    ''' GetCustomerData2 and GetSupplierData2 must return exactly the rows with the given unified
    ''' number, and must release their connection between calls.
    ''' </summary>
    <Fact>
    Public Sub CustomersAndSuppliersByUnifiedNumber()
        AddLookupRows()
        Dim gd As New ACCDAL.GetData
        ' Takes the first table's column values as strings, in returned order, so the expected
        ' arrays also check the order.
        Dim ids = Function(ds As DataSet, column As String) ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(column))).ToArray
        Assert.Equal(New String() {"C7001", "C7002"}, ids(gd.GetCustomerData2("77770001"), "CustomerID"))
        Assert.Equal(New String() {"S7001", "S7002"}, ids(gd.GetSupplierData2("77770002"), "SupplierID"))
        ' The supplier number matches no customer, and the customer number matches no supplier.
        Assert.Empty(ids(gd.GetCustomerData2("77770002"), "CustomerID"))
        Assert.Empty(ids(gd.GetSupplierData2("77770001"), "SupplierID"))
        ' With one pooled connection allowed, a second call that waits for a connection left open
        ' by the first times out or shows a box, which fails the zero-box assertion.
        TwiceOnOnePooledConnection(New ACCDAL.GetData, Sub(g) g.GetCustomerData2("77770001"))
        TwiceOnOnePooledConnection(New ACCDAL.GetData, Sub(g) g.GetSupplierData2("77770002"))
    End Sub

    ''' <summary>
    ''' GetStartAccountAMT returns debit total, credit total and their difference. Because other
    ''' rows exist, the test compares the change made by two inserted items.
    ''' </summary>
    <Fact>
    Public Sub StartAccountTotalsAreDecimals()
        Dim gd As New ACCDAL.GetData
        ' Totals before the insert, used as the baseline for the differences.
        Dim before() As Decimal = gd.GetStartAccountAMT()
        Try
            Exec("INSERT INTO AccItem (ItemID, ItemChineseName, DBalance, CBalance) VALUES ('6119001', '開帳借', 100.25, 0), ('6119002', '開帳貸', 0, 40.5)")
            Dim after() As Decimal = gd.GetStartAccountAMT()
            ' Subtracting the baseline leaves only the new rows: debit 100.25, credit 40.5, and
            ' difference 100.25 − 40.5 = 59.75.
            Assert.Equal(New Decimal() {100.25D, 40.5D, 59.75D}, after.Zip(before, Function(a, b) a - b).ToArray)
            ' The third total is checked directly as debit minus credit, not just through the
            ' change.
            Assert.Equal(after(0) - after(1), after(2))
        Finally
            ' The two items are removed even when an assertion fails, so the baseline holds for
            ' the next run.
            Exec("DELETE FROM AccItem WHERE ItemID IN ('6119001', '6119002')")
        End Try
    End Sub

End Class
