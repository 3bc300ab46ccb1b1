' Customers (BAS140), suppliers (BAS150), banks (BAS160), bank accounts (BAS170), modules (SY118),
' rights (SY130) and password change (SY140) through the SQL Server stand-in.
' This file's rows: customers "C6…", suppliers "S6…", banks "B6…", accounts "K6…", users "H6…".
Public Class PartyTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor clears the file's prefixed
    ''' rows before every test. BankAccount is listed before Bank so that accounts pointing at a
    ''' prefixed bank are removed before the bank itself.
    ''' </summary>
    Public Sub New()
        For Each t As String In {"BankAccount AccountID K6", "Bank BankID B6", "Customer CustomerID C6",
                                 "Supplier SupplierID S6", "Users UserID H6"}
            ' Each entry is table, key column and prefix separated by single spaces, so none of
            ' the three may contain a space; "Users UserID H6" gives p(0) "Users", p(1) "UserID"
            ' and p(2) "H6".
            Dim p() As String = t.Split(" "c)
            ' Only the prefix is a parameter. With % appended, "K6%" matches K6A01, K6N09 and
            ' K6R0000010 alike, while the table and column names are pasted into the SQL text.
            Exec("DELETE FROM " & p(0) & " WHERE " & p(1) & " LIKE @p0", p(2) & "%")
        Next
    End Sub

    ''' <summary>
    ''' Rows are taken in table order. Each row's chosen columns are converted, trimmed and joined
    ''' by "/", and the rows are joined by single spaces. Convert.ToString turns DBNull into an
    ''' empty part and keeps a decimal's stored scale, which is why a balance read back from the
    ''' database prints as 1500.50.
    ''' </summary>
    Private Shared Function Ids(ByVal t As DataTable, ByVal ParamArray columns() As String) As String
        Return String.Join(" ", t.Rows.Cast(Of DataRow).Select(
            Function(r) String.Join("/", columns.Select(Function(c) Convert.ToString(r(c)).Trim))))
    End Function

    ' The first column of the first table the class loads with its filters.
    Private Shared Function Keys(ByVal dal As ACCDAL.DALBase) As String
        ' Only Tables(0) and its first column are read, so the result follows the order in which
        ' the class returns rows. Assertions such as "C6F01 C6F02 C6F03" therefore also expect
        ' ascending key order.
        Dim t As DataTable = dal.CreateDataSet().Tables(0)
        Return Ids(t, t.Columns(0).ColumnName)
    End Function

    ''' <summary>
    ''' A user added without a password gets "pw". The password tests pass their own value so that
    ''' they can check the old one.
    ''' </summary>
    Private Shared Sub AddUser(ByVal id As String, ByVal name As String, Optional ByVal password As String = "pw")
        Exec("INSERT INTO Users(UserID, UserName, PasswordCode) VALUES (@p0, @p1, @p2)", id, name, password)
    End Sub

    ''' <summary>
    ''' Running is stored as 1 or 0 and is read back as the Boolean True or False in the rights
    ''' tables.
    ''' </summary>
    Private Shared Sub Grant(ByVal user As String, ByVal program As String, ByVal running As Integer)
        Exec("INSERT INTO UserAuthority(UserID, ProgramID, Running) VALUES (@p0, @p1, @p2)", user, program, running)
    End Sub

    ' Three customers or suppliers, prefix & 01-03, for the filters: name, unified number, two phones,
    ' address and last delivery/purchase date.
    Private Shared Sub MakeParties(ByVal table As String, ByVal columns As String, ByVal prefix As String)
        ' Each record is "suffix|name|unified number|phone 1|phone 2|address|date", and the prefix
        ' is glued on before splitting, so "C6F" & "01|…" yields key C6F01. The second and third
        ' rows share a phone area code and the start of the address, which lets the filters pick
        ' different subsets. The three dates fall in successive months.
        For Each v As String In {"01|北方商行|61000001|02-2700-1111|0911-000111|台北市信義路1號|2024-01-10",
                                 "02|南方商行|61000002|07-3300-2222|0922-000222|高雄市中山路2號|2024-02-20",
                                 "03|北極公司|61000003|07-3300-3333|0933-000333|高雄市民族路3號|2024-03-30"}
            ' Split returns seven strings, one per placeholder, and they are passed as the
            ' ParamArray. The columns argument must therefore name exactly seven columns in this
            ' same order.
            Exec("INSERT INTO " & table & "(" & columns & ") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                 (prefix & v).Split("|"c))
        Next
    End Sub

    <Fact>
    Public Sub CustomersAreAddedChangedAndDeleted()
        ' Setting BegID and EndID to the same prefix selects every key that starts with it, as the
        ' filter test later shows with three C6F rows.
        Dim customers As New ACCDAL.BAS140 With {.BegID = "C6A", .EndID = "C6A"}
        Dim ds As DataSet = customers.CreateDataSet()
        AddRow(ds.Tables("Customer"), "CustomerID", "C6A01", "CustomerAttribName", "甲商行", "CustomerName", "甲商行有限公司",
               "InvoiceNo", "60000001", "CreditLine", 50000D, "LastDeliveryDate", "2024/03/05")
        ' UpdateData reports a failed save by returning False rather than by throwing, so
        ' GetMessage(True) is passed as the assertion text to show why it failed.
        Assert.True(customers.UpdateData(ds), customers.GetMessage(True))
        ' AddCustomerID is expected to return one past the highest key with this prefix: C6A01 has
        ' been saved, so C6A02 follows.
        Assert.Equal("C6A02", customers.AddCustomerID("C6A"))

        ds = customers.CreateDataSet()
        ' Reloaded through the class, CreditLine 50000 prints without decimals and
        ' LastDeliveryDate prints in the slash form it was entered in.
        Assert.Equal("C6A01/甲商行/60000001/50000/2024/03/05",
                     Ids(ds.Tables(0), "CustomerID", "CustomerAttribName", "InvoiceNo", "CreditLine", "LastDeliveryDate"))
        ' Changing the key and another column of a loaded row in one save is expected to move the
        ' stored row to C6A09. The LIKE query below returns every C6A row, so a leftover C6A01
        ' would break the equality.
        ds.Tables(0).Rows(0)("CustomerID") = "C6A09"
        ds.Tables(0).Rows(0)("CreditLine") = 80000D
        Assert.True(customers.UpdateData(ds), customers.GetMessage(True))
        Assert.Equal("C6A09/甲商行有限公司/80000",
                     Ids(Table("SELECT * FROM Customer WHERE CustomerID LIKE @p0", "C6A%"), "CustomerID", "CustomerName", "CreditLine"))

        ds.Tables(0).Rows(0).Delete()
        Assert.True(customers.UpdateData(ds), customers.GetMessage(True))
        ' CheckCustomerID returns True for a key that is not in use; the numbers test shows an
        ' existing C6N09 giving False. True here therefore confirms that the delete reached the
        ' database.
        Assert.True(customers.CheckCustomerID("C6A09"))
    End Sub

    <Fact>
    Public Sub CustomerFiltersNarrowTheRows()
        ' Three rows, C6F01 to C6F03, are seeded. Each assertion below adds one or two filters on
        ' top of the prefix range and expects the listed survivors.
        MakeParties("Customer", "CustomerID, CustomerAttribName, InvoiceNo, ContactPhone1, ContactPhone2, CustomerAddress, LastDeliveryDate", "C6F")
        Assert.Equal("C6F01 C6F02 C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F"}))
        Assert.Equal("C6F02", Keys(New ACCDAL.BAS140 With {.BegID = "C6F02", .EndID = "C6F02"}))
        ' UnifyNo is compared with the InvoiceNo column, where MakeParties stored 61000002 for
        ' C6F02 only.
        Assert.Equal("C6F02", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .UnifyNo = "61000002"}))
        ' Name1 matches part of the short name: 北 occurs in the first and third names only.
        Assert.Equal("C6F01 C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .Name1 = "北"}))
        ' ContactPhone1 is matched as a substring of the first phone only: 2700 occurs in C6F01's
        ' first phone. Likewise, 0933 below occurs only in C6F03's second phone.
        Assert.Equal("C6F01", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .ContactPhone1 = "2700"}))
        Assert.Equal("C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .ContactPhone2 = "0933"}))
        Assert.Equal("C6F02 C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .CustomerAddress = "高雄"}))
        ' Filters combine with AND. Of the two rows with 北 in the name, only C6F03 also has an
        ' address starting like the second row's.
        Assert.Equal("C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .Name1 = "北", .CustomerAddress = "高雄"}))
        ' The date bounds compare against LastDeliveryDate. A start on the first of February keeps
        ' the February and March rows, an end on the first of March drops only the March row, and
        ' both bounds together leave C6F02 alone.
        Assert.Equal("C6F02 C6F03", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .BegDelDate = "2024/02/01"}))
        Assert.Equal("C6F01 C6F02", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .EndDelDate = "2024/03/01"}))
        Assert.Equal("C6F02", Keys(New ACCDAL.BAS140 With {.BegID = "C6F", .EndID = "C6F", .BegDelDate = "2024/02/01", .EndDelDate = "2024/03/01"}))
    End Sub

    <Fact>
    Public Sub CustomerNumbersChecksAndDuplicates()
        Exec("INSERT INTO Customer(CustomerID, InvoiceNo) VALUES (@p0, @p1)", "C6N09", "62000009")
        Dim customers As New ACCDAL.BAS140 With {.BegID = "C6N", .EndID = "C6N"}
        ' The increment keeps the two-digit width of the existing suffix, so C6N09 becomes C6N10.
        Assert.Equal("C6N10", customers.AddCustomerID("C6N"))
        ' With spaces around the prefix and no existing C6Z row, the expected result is the
        ' trimmed prefix followed by 00001.
        Assert.Equal("C6Z00001", customers.AddCustomerID(" C6Z "))
        ' The Check methods return False when the value already exists and True when it is free:
        ' C6N09 is taken and C6N08 is not.
        Assert.False(customers.CheckCustomerID("C6N09"))
        Assert.True(customers.CheckCustomerID("C6N08"))
        ' The unified number is checked against the InvoiceNo column, which is where the seeded
        ' row stores 62000009.
        Assert.False(customers.CheckCustomerUnifyNo("62000009"))
        Assert.True(customers.CheckCustomerUnifyNo("62000008"))
        Assert.False(customers.CheckDuplicate("C6N09"))
        Assert.True(customers.CheckDuplicate("C6N08"))

        Dim ds As DataSet = customers.CreateDataSet()
        ' A duplicate key gets past the in-memory table but is refused at save time. UpdateData
        ' returns False, and the message holds the fixed text asserted next.
        AddRow(ds.Tables(0), "CustomerID", "C6N09")
        Assert.False(customers.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", customers.GetMessage(True))
    End Sub

    <Fact>
    Public Sub SuppliersAreAddedChangedAndDeleted()
        ' The supplier class mirrors the customer one. Prepaid and LastPurchaseDate take the
        ' places of CreditLine and LastDeliveryDate, and numbering, the free-is-True checks and
        ' key changes behave the same way.
        Dim suppliers As New ACCDAL.BAS150 With {.BegID = "S6A", .EndID = "S6A"}
        Dim ds As DataSet = suppliers.CreateDataSet()
        AddRow(ds.Tables("Supplier"), "SupplierID", "S6A01", "SupplierAttribName", "乙工廠", "SupplierName", "乙工廠股份有限公司",
               "InvoiceNo", "60000002", "Prepaid", 3000D, "LastPurchaseDate", "2024/04/06")
        Assert.True(suppliers.UpdateData(ds), suppliers.GetMessage(True))
        Assert.Equal("S6A02", suppliers.AddSupplierID("S6A"))

        ds = suppliers.CreateDataSet()
        Assert.Equal("S6A01/乙工廠/60000002/3000/2024/04/06",
                     Ids(ds.Tables(0), "SupplierID", "SupplierAttribName", "InvoiceNo", "Prepaid", "LastPurchaseDate"))
        ' As with customers, the key change and the Prepaid change go out in one save and must
        ' leave a single S6A09 row.
        ds.Tables(0).Rows(0)("SupplierID") = "S6A09"
        ds.Tables(0).Rows(0)("Prepaid") = 4500D
        Assert.True(suppliers.UpdateData(ds), suppliers.GetMessage(True))
        Assert.Equal("S6A09/乙工廠股份有限公司/4500",
                     Ids(Table("SELECT * FROM Supplier WHERE SupplierID LIKE @p0", "S6A%"), "SupplierID", "SupplierName", "Prepaid"))

        ds.Tables(0).Rows(0).Delete()
        Assert.True(suppliers.UpdateData(ds), suppliers.GetMessage(True))
        Assert.True(suppliers.CheckSupplierID("S6A09"))
    End Sub

    <Fact>
    Public Sub SupplierFiltersNarrowTheRows()
        ' Supplier columns are named Phone1, Phone2 and CompanyAddress, but the class exposes the
        ' phone filters under the same ContactPhone1 and ContactPhone2 names used for customers.
        MakeParties("Supplier", "SupplierID, SupplierAttribName, InvoiceNo, Phone1, Phone2, CompanyAddress, LastPurchaseDate", "S6F")
        Assert.Equal("S6F01 S6F02 S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F"}))
        Assert.Equal("S6F02", Keys(New ACCDAL.BAS150 With {.BegID = "S6F02", .EndID = "S6F02"}))
        Assert.Equal("S6F02", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .UnifyNo = "61000002"}))
        Assert.Equal("S6F01 S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .Name1 = "北"}))
        Assert.Equal("S6F01", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .ContactPhone1 = "2700"}))
        Assert.Equal("S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .ContactPhone2 = "0933"}))
        Assert.Equal("S6F02 S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .CompanyAddress = "高雄"}))
        Assert.Equal("S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .Name1 = "北", .CompanyAddress = "高雄"}))
        ' BegPurDate and EndPurDate bound LastPurchaseDate in the same way the delivery-date
        ' bounds do for customers.
        Assert.Equal("S6F02 S6F03", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .BegPurDate = "2024/02/01"}))
        Assert.Equal("S6F01 S6F02", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .EndPurDate = "2024/03/01"}))
        Assert.Equal("S6F02", Keys(New ACCDAL.BAS150 With {.BegID = "S6F", .EndID = "S6F", .BegPurDate = "2024/02/01", .EndPurDate = "2024/03/01"}))
    End Sub

    <Fact>
    Public Sub SupplierNumbersChecksAndDuplicates()
        Exec("INSERT INTO Supplier(SupplierID, InvoiceNo) VALUES (@p0, @p1)", "S6N09", "62000009")
        Dim suppliers As New ACCDAL.BAS150 With {.BegID = "S6N", .EndID = "S6N"}
        Assert.Equal("S6N10", suppliers.AddSupplierID("S6N"))
        ' An unused supplier prefix also starts at a five-digit suffix, unlike the four-digit
        ' start expected for banks and accounts.
        Assert.Equal("S6Z00001", suppliers.AddSupplierID(" S6Z "))
        Assert.False(suppliers.CheckSupplierID("S6N09"))
        Assert.True(suppliers.CheckSupplierID("S6N08"))
        Assert.False(suppliers.CheckSupplierUnifyNo("62000009"))
        Assert.True(suppliers.CheckSupplierUnifyNo("62000008"))
        Assert.False(suppliers.CheckDuplicate("S6N09"))
        Assert.True(suppliers.CheckDuplicate("S6N08"))

        Dim ds As DataSet = suppliers.CreateDataSet()
        AddRow(ds.Tables(0), "SupplierID", "S6N09")
        Assert.False(suppliers.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", suppliers.GetMessage(True))
    End Sub

    <Fact>
    Public Sub BanksAreLoadedAddedChangedAndDeleted()
        Dim banks As New ACCDAL.BAS160 With {.BegID = "B6A", .EndID = "B6A"}
        Dim ds As DataSet = banks.CreateDataSet()
        ' Rows.Add fills columns by position, so this relies on the Bank table loading BankID,
        ' BankAttribName and BankName as its first three columns.
        ds.Tables("Bank").Rows.Add("B6A1", "六銀", "第六商業銀行")
        ds.Tables("Bank").Rows.Add("B6A2", "七銀", "第七商業銀行")
        Assert.True(banks.UpdateData(ds), banks.GetMessage(True))
        ' BankAttribName matches part of the short name, so 七 picks only B6A2.
        Assert.Equal("B6A2", Keys(New ACCDAL.BAS160 With {.BegID = "B6A", .EndID = "B6A", .BankAttribName = "七"}))

        ds = banks.CreateDataSet()
        Assert.Equal("B6A1/六銀 B6A2/七銀", Ids(ds.Tables(0), "BankID", "BankAttribName"))
        ' A key change on the second row and a delete of the first row go out in one UpdateData
        ' call. Afterwards only B6A5 should be stored, with its short name kept and its full name
        ' changed.
        ds.Tables(0).Rows(1)("BankID") = "B6A5"
        ds.Tables(0).Rows(1)("BankName") = "第七銀行"
        ds.Tables(0).Rows(0).Delete()
        Assert.True(banks.UpdateData(ds), banks.GetMessage(True))
        Assert.Equal("B6A5/七銀/第七銀行", Ids(Table("SELECT * FROM Bank WHERE BankID LIKE @p0", "B6A%"), "BankID", "BankAttribName", "BankName"))
    End Sub

    <Fact>
    Public Sub BankNumbersChecksAndRefusedSaves()
        Exec("INSERT INTO Bank(BankID, BankAttribName) VALUES (@p0, @p1)", "B6N09", "六銀")
        ' Account K6N09 points at bank B6N09, and this is what later makes deleting that bank
        ' fail.
        Exec("INSERT INTO BankAccount(AccountID, BankID) VALUES (@p0, @p1)", "K6N09", "B6N09")
        Dim banks As New ACCDAL.BAS160 With {.BegID = "B6N", .EndID = "B6N"}
        Assert.Equal("B6N10", banks.AddBankID("B6N"))
        ' A prefix with no existing bank starts at a four-digit 0001 suffix.
        Assert.Equal("B6Z0001", banks.AddBankID("B6Z"))
        Assert.False(banks.CheckBankID("B6N09"))
        Assert.True(banks.CheckBankID("B6N08"))
        Assert.False(banks.CheckDuplicate("B6N09"))
        Assert.True(banks.CheckDuplicate("B6N08"))

        Dim ds As DataSet = banks.CreateDataSet()
        ' Rows(0) is B6N09, the only bank in the B6N range. The save is refused because an account
        ' still uses it, and CheckBankID staying False confirms that the row was not removed.
        ds.Tables(0).Rows(0).Delete()
        Assert.False(banks.UpdateData(ds))
        Assert.Equal("儲存失敗！因為【BankAccount】裡有這個BankID的資料！", banks.GetMessage(True))
        Assert.False(banks.CheckBankID("B6N09"))
        ds = banks.CreateDataSet()
        ' Adding a row whose key already exists is refused at save time with the same
        ' duplicate-key text as for customers and suppliers.
        ds.Tables(0).Rows.Add("B6N09", "重複", "重複")
        Assert.False(banks.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", banks.GetMessage(True))
    End Sub

    <Fact>
    Public Sub BankAccountsAreLoadedAddedChangedAndDeleted()
        ' The bank row is inserted before the account is saved, because a BankID with no bank row
        ' is refused, as the next test shows.
        Exec("INSERT INTO Bank(BankID, BankAttribName) VALUES (@p0, @p1)", "B6K1", "六銀")
        Dim accounts As New ACCDAL.BAS170 With {.BegID = "K6A", .EndID = "K6A"}
        Dim ds As DataSet = accounts.CreateDataSet()
        ' BankAttribName is not written here. On reload it is filled from the bank that the row
        ' points at, and EndBalance 1500.5 comes back as 1500.50.
        AddRow(ds.Tables("BankAccount"), "AccountID", "K6A01", "BankID", "B6K1", "AccountNo", "600-123",
               "StartBalance", 1000D, "EndBalance", 1500.5D, "SafeBalance", 200D)
        Assert.True(accounts.UpdateData(ds), accounts.GetMessage(True))
        ' K6A01 exists, so the next account number is K6A02.
        Assert.Equal("K6A02", accounts.AddAcccountID("K6A"))

        ds = accounts.CreateDataSet()
        Assert.Equal("K6A01/六銀/600-123/1500.50", Ids(ds.Tables(0), "AccountID", "BankAttribName", "AccountNo", "EndBalance"))
        ' Notes and EndBalance change in place, and the direct query checks that both reached the
        ' table.
        ds.Tables(0).Rows(0)("Notes") = "薪資戶"
        ds.Tables(0).Rows(0)("EndBalance") = 2500.25D
        Assert.True(accounts.UpdateData(ds), accounts.GetMessage(True))
        Assert.Equal("K6A01/薪資戶/2500.25", Ids(Table("SELECT * FROM BankAccount WHERE AccountID LIKE @p0", "K6A%"), "AccountID", "Notes", "EndBalance"))

        ds.Tables(0).Rows(0).Delete()
        Assert.True(accounts.UpdateData(ds), accounts.GetMessage(True))
        ' After the delete, CheckDuplicate returning True means that no K6A01 row remains.
        Assert.True(accounts.CheckDuplicate("K6A01"))
    End Sub

    <Fact>
    Public Sub BankAccountNumbersChecksAndRefusedSaves()
        Exec("INSERT INTO Bank(BankID, BankAttribName) VALUES (@p0, @p1)", "B6M1", "六銀")
        Exec("INSERT INTO BankAccount(AccountID, BankID) VALUES (@p0, @p1)", "K6N09", "B6M1")
        Dim accounts As New ACCDAL.BAS170 With {.BegID = "K6N", .EndID = "K6N"}
        ' K6N09 becomes K6N10, and the unused prefix K6Z starts at four digits.
        Assert.Equal("K6N10", accounts.AddAcccountID("K6N"))
        Assert.Equal("K6Z0001", accounts.AddAcccountID("K6Z"))
        ' CheckBankID looks the key up among banks, not accounts.
        Assert.False(accounts.CheckBankID("B6M1"))
        Assert.True(accounts.CheckBankID("K6N09"))
        ' CheckDuplicate's table name arrives as "BankAccoun".
        Assert.False(accounts.CheckDuplicate("K6N09"))
        Assert.True(accounts.CheckDuplicate("K6N08"))
        ' Range bounds keep the whole ten characters of an account ID.
        Exec("INSERT INTO BankAccount(AccountID, BankID) VALUES ('K6R0000001', 'B6M1'), ('K6R0000002', 'B6M1'), ('K6R0000010', 'B6M1')")
        Assert.Equal("K6R0000002", Keys(New ACCDAL.BAS170 With {.BegID = "K6R0000002", .EndID = "K6R0000002"}))

        Dim ds As DataSet = accounts.CreateDataSet()
        ' B6M9 has no bank row, so the save is refused with the message asserted below.
        AddRow(ds.Tables(0), "AccountID", "K6N01", "BankID", "B6M9")
        Assert.False(accounts.UpdateData(ds))
        Assert.Equal("儲存失敗！因為【Bank】裡有這個BankID的資料！", accounts.GetMessage(True))
        ds = accounts.CreateDataSet()
        ' K6N09 already exists from the insert at the start of the test, so this save hits the
        ' duplicate-key check.
        AddRow(ds.Tables(0), "AccountID", "K6N09", "BankID", "B6M1")
        Assert.False(accounts.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", accounts.GetMessage(True))
    End Sub

    <Fact>
    Public Sub ModuleIsRenamedAndResequenced()
        ' Module TL is a shared row outside this file's prefixes. Its name and sequence are
        ' therefore read first and written back in Finally, even when an assertion fails.
        Dim before As DataTable = Table("SELECT ModuleName, SequenceNo FROM Modules WHERE ModuleID = 'TL'")
        Try
            Dim modules As New ACCDAL.SY118 With {.BegID = "TL", .EndID = "TL"}
            Dim ds As DataSet = modules.CreateDataSet()
            ds.Tables("Modules").Rows(0)("ModuleName") = "單據檢查六"
            ' SequenceNo is set as the string "10". The unfiltered load below is expected to place
            ' TL after SY once this has been saved.
            ds.Tables("Modules").Rows(0)("SequenceNo") = "10"
            Assert.True(modules.UpdateData(ds), modules.GetMessage(True))
            ' Keys on an unfiltered SY118 returns every module ID in the class's order, and it is
            ' split back into an array so that two positions can be compared.
            Dim order As String() = Keys(New ACCDAL.SY118).Split(" "c)
            Assert.True(Array.IndexOf(order, "TL") > Array.IndexOf(order, "SY"), String.Join(" ", order))
            ' ModuleName matches part of the name. The saved name contains 檢查六, so TL is the
            ' single row returned, with its new values.
            Assert.Equal("TL/單據檢查六/10", Ids(New ACCDAL.SY118 With {.ModuleName = "檢查六"}.CreateDataSet().Tables(0), "ModuleID", "ModuleName", "SequenceNo"))
        Finally
            ' before.Rows(0) holds ModuleName and then SequenceNo, the two columns selected at the
            ' start.
            Exec("UPDATE Modules SET ModuleName = @p0, SequenceNo = @p1 WHERE ModuleID = 'TL'", before.Rows(0)(0), before.Rows(0)(1))
        End Try
    End Sub

    <Fact>
    Public Sub ModuleIdRangeAndDuplicateId()
        Assert.Equal("BI/票據作業", Ids(New ACCDAL.SY118 With {.BegID = "BI", .EndID = "BI"}.CreateDataSet().Tables(0), "ModuleID", "ModuleName"))
        Dim modules As New ACCDAL.SY118 With {.BegID = "TL", .EndID = "TL"}
        Dim ds As DataSet = modules.CreateDataSet()
        ' Renaming TL's key to the existing SY must fail. The count afterwards shows TL still
        ' stored once, so the refused save left the table as it was.
        ds.Tables(0).Rows(0)("ModuleID") = "SY"
        Assert.False(modules.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", modules.GetMessage(True))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Modules WHERE ModuleID = 'TL'")))
    End Sub

    <Fact>
    Public Sub RightsAreLoadedChangedAndDeleted()
        AddUser("H6R1", "六甲")
        AddUser("H6R2", "六乙")
        ' BAS120 is granted with Running 0 so that the load shows one False right. SY140 is
        ' granted so that it can be deleted below.
        Grant("H6R1", "BAS110", 1)
        Grant("H6R1", "BAS120", 0)
        Grant("H6R1", "SY140", 1)
        Grant("H6R2", "VOU100", 1)
        Dim rights As New ACCDAL.SY130 With {.BegID = "H6R", .EndID = "H6R"}
        Dim ds As DataSet = rights.CreateDataSet()
        ' CreateDataSet fills two tables: Users with the matching users and UserAuthority with
        ' their rights.
        Assert.Equal("H6R1/六甲 H6R2/六乙", Ids(ds.Tables("Users"), "UserID", "UserName"))
        Dim ua As DataTable = ds.Tables("UserAuthority")
        ' The DataView sorts rights by UserID and then ProgramID, so the expected string does not
        ' depend on load order. ProgramName and ModuleName arrive with each right, and Running
        ' reads as True or False.
        Assert.Equal("H6R1/BAS110/部門資料/基本資料/True H6R1/BAS120/會計科目/基本資料/False H6R1/SY140/變更密碼/系統管理/True H6R2/VOU100/傳票輸入/傳票作業/True",
                     Ids(New DataView(ua, "", "UserID, ProgramID", DataViewRowState.CurrentRows).ToTable(), "UserID", "ProgramID", "ProgramName", "ModuleName", "Running"))

        ' One right is switched on and another is deleted in the same DataSet. A single UpdateData
        ' must apply both, leaving BAS110 and BAS120 on and SY140 gone.
        ua.Select("ProgramID = 'BAS120'")(0)("Running") = True
        ua.Select("ProgramID = 'SY140'")(0).Delete()
        Assert.True(rights.UpdateData(ds), rights.GetMessage(True))
        Assert.Equal("BAS110/True BAS120/True", Ids(Table("SELECT ProgramID, Running FROM UserAuthority WHERE UserID = @p0 ORDER BY ProgramID", "H6R1"), "ProgramID", "Running"))
    End Sub

    <Fact>
    Public Sub RightsFiltersModuleGrantsAndRefusedSave()
        AddUser("H6G1", "六丙")
        AddUser("H6G2", "六丁")
        Grant("H6G1", "SY140", 1)
        Grant("H6G2", "BAS110", 1)
        Grant("H6G2", "SY110", 1)
        ' Returns each loaded right as UserID/ProgramID, sorted the same way as in the previous
        ' test.
        Dim load = Function(s As ACCDAL.SY130) As String
                       Dim ua As DataTable = s.CreateDataSet().Tables("UserAuthority")
                       Return Ids(New DataView(ua, "", "UserID, ProgramID", DataViewRowState.CurrentRows).ToTable(), "UserID", "ProgramID")
                   End Function
        ' UserName narrows the users to H6G2, and the rights table follows, so only H6G2's two
        ' rights are loaded.
        Dim rights As New ACCDAL.SY130 With {.BegID = "H6G", .EndID = "H6G", .UserName = "六丁"}
        Assert.Equal("H6G2", Keys(rights))
        Assert.Equal("H6G2/BAS110 H6G2/SY110", load(rights))
        ' BegModuleID and EndModuleID of SY keep only the rights whose program lies in module SY,
        ' across both users.
        Assert.Equal("H6G1/SY140 H6G2/SY110", load(New ACCDAL.SY130 With {.BegID = "H6G", .EndID = "H6G", .BegModuleID = "SY", .EndModuleID = "SY"}))
        Assert.Equal("H6G2/BAS110", load(New ACCDAL.SY130 With {.BegID = "H6G", .EndID = "H6G", .ModuleName = "基本"}))

        ' InsertUserAuthority grants H6G1 the SY programs as running rights. Counting afterwards
        ' expects five, a total that includes the SY140 right the user already had. A second call
        ' for the same user and module is expected to return False.
        Assert.True(rights.InsertUserAuthority("H6G1", "SY"))
        Assert.Equal(5, CInt(Scalar("SELECT COUNT(*) FROM UserAuthority WHERE UserID = @p0 AND ProgramID LIKE 'SY%' AND Running = 1", "H6G1")))
        Assert.False(rights.InsertUserAuthority("H6G1", "SY"))

        Dim ds As DataSet = rights.CreateDataSet()
        ' XX999 is not a program, so the row is rejected, and the message carries the foreign
        ' key's constraint name.
        AddRow(ds.Tables("UserAuthority"), "UserID", "H6G2", "ProgramID", "XX999", "Running", True)
        Assert.False(rights.UpdateData(ds))
        Assert.Contains("FK_UserAuthority_Programs", rights.GetMessage(True))
    End Sub

    <Fact>
    Public Sub PasswordIsChangedAndLoginUsesIt()
        AddUser("H6P1", "六戊", "old1")
        ' CheckUserPassword compares OldPassword with the stored value. UpdatePassword then stores
        ' NewPassword, and afterwards login accepts only the new value.
        Dim change As New ACCDAL.SY140 With {.UserID = "H6P1", .OldPassword = "old1", .NewPassword = "new2"}
        Assert.True(change.CheckUserPassword())
        Assert.True(change.UpdatePassword())
        Assert.True(New ACCDAL.UserAuth().LoginValidated("H6P1", "new2"))
        Assert.False(New ACCDAL.UserAuth().LoginValidated("H6P1", "old1"))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUserIsRefused()
        AddUser("H6P2", "六己", "old1")
        ' A wrong old password and an unknown user both fail the check, and updating an unknown
        ' user returns False. The last line shows that the right old password still works, so none
        ' of the failed calls changed H6P2's password.
        Assert.False(New ACCDAL.SY140 With {.UserID = "H6P2", .OldPassword = "old2"}.CheckUserPassword())
        Assert.False(New ACCDAL.SY140 With {.UserID = "H6P9", .OldPassword = "old1"}.CheckUserPassword())
        Assert.False(New ACCDAL.SY140 With {.UserID = "H6P9", .NewPassword = "new2"}.UpdatePassword())
        Assert.True(New ACCDAL.SY140 With {.UserID = "H6P2", .OldPassword = "old1"}.CheckUserPassword())
    End Sub

End Class
