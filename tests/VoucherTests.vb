' Vouchers (VOU100), drafts and their transfer, posting, bank slips, bills (BIL100) and the year-end
' close through the SQL Server stand-in. This file's rows: items 5…, departments V8x, bills BL8…,
' bank B81, account K81, customer C81, supplier S81, slips F8…, record group V81, vouchers dated in
' 2030-2031 (drafts and formal ones 119…/120…), balances of departments V8x in 2030-2032.
Public Class VoucherTests

    ''' <summary>
    ''' Brings every table this file uses back to the same state before each test, whatever an
    ''' earlier run left. Rows are matched by this file's id prefixes and dates, so other tests'
    ''' rows stay. Detail rows are deleted before their masters, and the fixed items, departments,
    ''' bank, account (balance 1000), customer and supplier are re-inserted last.
    ''' </summary>
    Private Shared Sub Fresh()
        For Each sql As String In {
            "DELETE FROM AccVoucherDetail WHERE LEFT(VoucherID,3) IN ('203','119','120')",
            "DELETE FROM AccVoucher WHERE LEFT(VoucherID,3) IN ('203','119','120') OR (VoucherDate >= '2030-01-01' AND VoucherDate < '2032-01-01')",
            "DELETE FROM VoucDetail WHERE LEFT(VoucID,3) IN ('119','120')", "DELETE FROM VoucMaster WHERE LEFT(VoucID,3) IN ('119','120')",
            "DELETE FROM VoucDetailTemp WHERE LEFT(VoucID,3) IN ('119','120')", "DELETE FROM VoucMasterTemp WHERE LEFT(VoucID,3) IN ('119','120')",
            "DELETE FROM AccBalance WHERE Year BETWEEN '2030' AND '2032' AND DepNo LIKE 'V8%'",
            "DELETE FROM AccBillingDetail WHERE BillingID LIKE 'BL8%'", "DELETE FROM AccBilling WHERE BillingID LIKE 'BL8%'",
            "DELETE FROM BankFund WHERE FundID LIKE 'F8%'", "DELETE FROM BankAccount WHERE AccountID LIKE 'K8%'",
            "DELETE FROM Bank WHERE BankID LIKE 'B8%'", "DELETE FROM Customer WHERE CustomerID LIKE 'C8%'",
            "DELETE FROM Supplier WHERE SupplierID LIKE 'S8%'", "DELETE FROM AccRecordDetail WHERE RecordID = 'V81'",
            "DELETE FROM AccRecord WHERE RecordID = 'V81'", "DELETE FROM Department WHERE DepNo LIKE 'V8%'",
            "DELETE FROM AccItem WHERE ItemID IN ('5101001','5201001','5110001','5120001')",
            "INSERT INTO Department(DepNo, DepName) VALUES ('V81','八一部'), ('V82','八二部')",
            "INSERT INTO AccItem(ItemID, ItemChineseName) VALUES ('5101001','勞務收入'), ('5201001','租金支出'), ('5110001','八一存款'), ('5120001','暫收款')",
            "INSERT INTO Bank(BankID, BankAttribName) VALUES ('B81','八一銀行')",
            "INSERT INTO BankAccount(AccountID, BankID, AccountNo, ItemID, EndBalance) VALUES ('K81','B81','81-001','5110001',1000)",
            "INSERT INTO Customer(CustomerID, CustomerAttribName) VALUES ('C81','八一客戶')",
            "INSERT INTO Supplier(SupplierID, SupplierAttribName) VALUES ('S81','八一廠商')"}
            ' Each statement runs on its own, so a failure stops at the statement that failed.
            Exec(sql)
        Next
    End Sub

    ' A voucher made directly; each line is "item dep debit credit".
    Private Shared Sub Voucher(ByVal id As String, ByVal type As String, ByVal day As Date, ByVal ParamArray lines() As String)
        ' Vouchers made here start with Status '1', the state that VouPost posts.
        Exec("INSERT INTO AccVoucher(VoucherID, VoucherType, VoucherDate, Status) VALUES (@p0, @p1, @p2, '1')", id, type, day)
        For i As Integer = 0 To lines.Length - 1
            ' Fields are split on single spaces, so an item or department value cannot contain
            ' one. For example, "5201001 V81 40 0" becomes item 5201001, department V81, debit 40,
            ' credit 0, and SEQ numbers start at 1.
            Dim p() As String = lines(i).Split(" "c)
            Exec("INSERT INTO AccVoucherDetail(VoucherID, SEQ, ItemID, DepNo, DAmount, CAmount) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                 id, i + 1, p(0), p(1), CDec(p(2)), CDec(p(3)))
        Next
    End Sub

    Private Shared Function Ids(ByVal rows As IEnumerable(Of DataRow), ByVal ParamArray columns() As String) As String()
        ' Joins the chosen columns of each row with "/". Decimals are formatted "0.##", so 700.00
        ' gives "700" and 59.75 stays "59.75"; other values are trimmed, and DBNull gives "".
        Return rows.Select(Function(r) String.Join("/", columns.Select(Function(c) If(TypeOf r(c) Is Decimal, CDec(r(c)).ToString("0.##"), r(c).ToString.Trim)))).ToArray
    End Function

    Private Shared Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As DataRow()
        ' Select with no filter returns every row of the filled table as an array.
        Return Table(sql, values).Select()
    End Function

    ' The AccBalance row as "debit/credit/balance", or "none".
    Private Shared Function Bal(ByVal year As String, ByVal mon As String, ByVal item As String, ByVal dep As String) As String
        Dim r() As DataRow = Rows("SELECT DAMT, CAMT, Bal FROM AccBalance WHERE Year = @p0 AND Mon = @p1 AND ItemID = @p2 AND DepNo = @p3", year, mon, item, dep)
        ' Only the first matching row is reported, and "none" lets a test assert that no row was
        ' written.
        Return If(r.Length = 0, "none", Ids(r, "DAMT", "CAMT", "Bal")(0))
    End Function

    Private Shared Function Par(ByVal name As String) As String
        ' A fresh Utility is used for each read, so each call gets the value stored at that
        ' moment.
        Return New ACCDAL.Utility().GetParValue(name)
    End Function

    Private Shared Sub SetPar(ByVal name As String, ByVal value As String)
        ' Tests that change a setting with this save the old value first and put it back in a
        ' Finally block.
        Call New ACCDAL.Utility().CreateUpdateParValue(name, value)
    End Sub

    Private Shared Function EndBalance() As Decimal
        ' Fresh sets K81's balance to 1000, so each expected balance is 1000 plus the bill and
        ' slip effects of that test.
        Return CDec(Scalar("SELECT EndBalance FROM BankAccount WHERE AccountID = 'K81'"))
    End Function

    ''' <summary>
    ''' Adds three vouchers through VOU100's DataSet, reloads them by id range and by date range
    ''' with a type, then changes, deletes and duplicates them through UpdateData.
    ''' </summary>
    <Fact>
    Public Sub VouchersAreLoadedAddedChangedAndDeleted()
        Fresh()
        ' Fresh removed every 2030 voucher, so the date-range load starts empty and the added rows
        ' are inserts.
        Dim vou As New ACCDAL.VOU100 With {.BegDate = "2030/1/1", .EndDate = "2030/12/31"}
        Dim ds As DataSet = vou.CreateDataSet()
        Assert.Equal(0, ds.Tables("AccVoucher").Rows.Count)
        ' Each string is "id type date" followed by groups of four: item, department, debit,
        ' credit.
        For Each v In {"203005010001 3 2030/5/1 5201001 V81 700 0 5101001 V82 0 700", "203005020001 1 2030/5/2 5101001 V81 0 250",
                       "203006010001 3 2030/6/1 5201001 V82 90 0 5101001 V82 0 90"}
            Dim p() As String = v.Split(" "c)
            ' Amount is the first line's debit plus credit: 700 + 0 = 700 for the first voucher
            ' and 0 + 250 = 250 for the second.
            AddRow(ds.Tables("AccVoucher"), "VoucherID", p(0), "VoucherType", p(1), "VoucherDate", CDate(p(2)), "Status", "1", "SysUser", "V8", "Amount", CDec(p(5)) + CDec(p(6)), "Notes", "記" & p(0))
            ' i takes 3, 7, …, so SEQ = (i + 1) \ 4 gives 1 and 2.
            For i As Integer = 3 To p.Length - 1 Step 4
                AddRow(ds.Tables("AccVoucherDetail"), "VoucherID", p(0), "SEQ", (i + 1) \ 4, "ItemID", p(i), "DepNo", p(i + 1), "DAmount", CDec(p(i + 2)), "CAmount", CDec(p(i + 3)))
            Next
        Next
        ' The message from GetMessage is shown only when the update fails.
        Assert.True(vou.UpdateData(ds), vou.GetMessage(True))

        vou = New ACCDAL.VOU100 With {.BegID = "203005", .EndID = "203005", .Type = "0"}
        ds = vou.CreateDataSet()
        ' Type "0" returns both the type 1 and the type 3 voucher, so it does not filter by type;
        ' the type 1 voucher is expected first.
        Assert.Equal({"203005020001/1", "203005010001/3"}, Ids(ds.Tables("AccVoucher").Rows.Cast(Of DataRow), "VoucherID", "VoucherType"))
        ' The detail rows carry item and department names looked up from their ids.
        Assert.Equal({"203005010001/1/5201001/租金支出/V81/八一部/700", "203005010001/2/5101001/勞務收入/V82/八二部/0", "203005020001/1/5101001/勞務收入/V81/八一部/0"},
                     Ids(ds.Tables("AccVoucherDetail").Select(), "VoucherID", "SEQ", "ItemID", "ItemChineseName", "DepNo", "DepName", "DAmount"))
        ' The range from 5/2 to 6/30 with Type "3" leaves out the type 1 voucher of 5/2 and keeps
        ' only 203006010001.
        vou = New ACCDAL.VOU100 With {.BegDate = "2030/5/2", .EndDate = "2030/6/30", .Type = "3"}
        ds = vou.CreateDataSet()
        Assert.Equal({"203006010001"}, Ids(ds.Tables("AccVoucher").Select(), "VoucherID"))
        Assert.Equal(2, ds.Tables("AccVoucherDetail").Rows.Count)

        Dim master As DataRow = ds.Tables("AccVoucher").Rows(0)
        master("Notes") = "改過"
        ' The child rows come through the DataSet relation MasterDetail; lines(0) is SEQ 1.
        Dim lines() As DataRow = master.GetChildRows("MasterDetail")
        lines(0)("DAmount") = 95D
        lines(1)("CAmount") = 95D
        AddRow(ds.Tables("AccVoucherDetail"), "VoucherID", "203006010001", "SEQ", 3, "ItemID", "5120001", "DepNo", "V82", "DAmount", 0D, "CAmount", 0D)
        Assert.True(vou.UpdateData(ds), vou.GetMessage(True))
        Assert.Equal("改過", Scalar("SELECT Notes FROM AccVoucher WHERE VoucherID = '203006010001'"))
        ' The update both changes the existing lines and inserts SEQ 3.
        Assert.Equal({"1/95/0", "2/0/95", "3/0/0"}, Ids(Rows("SELECT * FROM AccVoucherDetail WHERE VoucherID = '203006010001' ORDER BY SEQ"), "SEQ", "DAmount", "CAmount"))

        lines(0).Delete()
        Assert.True(vou.UpdateData(ds), vou.GetMessage(True))
        ' Deleting SEQ 1 leaves 2 and 3; the remaining lines are not renumbered.
        Assert.Equal({"2", "3"}, Ids(Rows("SELECT SEQ FROM AccVoucherDetail WHERE VoucherID = '203006010001' ORDER BY SEQ"), "SEQ"))
        master.Delete()
        Assert.True(vou.UpdateData(ds), vou.GetMessage(True))
        ' Deleting the master also removes its remaining detail rows.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccVoucherDetail WHERE VoucherID = '203006010001'")))
        ' CheckDuplicate returns True when the id is free (the voucher just deleted) and False
        ' when it is taken.
        Assert.True(vou.CheckDuplicate("203006010001"))
        Assert.False(vou.CheckDuplicate("203005010001"))

        ds = vou.CreateDataSet()
        AddRow(ds.Tables("AccVoucher"), "VoucherID", "203005010001", "VoucherType", "3", "VoucherDate", #5/1/2030#)
        ' Adding a row whose id already exists makes UpdateData return False, and the message
        ' names that id.
        Assert.False(vou.UpdateData(ds))
        Assert.Contains("203005010001", vou.GetMessage(True))
    End Sub

    ''' <summary>
    ''' AddID builds the next voucher number from a date: the date digits plus a sequence that
    ''' continues after the highest existing number for that day.
    ''' </summary>
    <Fact>
    Public Sub VoucherNumbersFollowTheDate()
        Fresh()
        Dim vou As New ACCDAL.VOU100
        ' No voucher exists for 2030/5/3, so the sequence starts at 0001 after yyyymmdd.
        Assert.Equal("203005030001", vou.AddID("2030/5/3"))
        Voucher("203005030001", "3", #5/3/2030#)
        Voucher("203005030002", "3", #5/3/2030#)
        ' After 0001 and 0002, the next is 0003; "2030/05/03" and "2030/5/3" give the same date.
        Assert.Equal("203005030003", vou.AddID("2030/05/03"))
        Dim today As String = New ACCDAL.Utility().AutoDateToString(Date.Today)
        ' An empty date uses today, formatted with the current date style.
        Assert.Matches("^" & today & "\d{4}$", vou.AddID(""))
        Dim max As String = CStr(Scalar("SELECT MAX(VoucherID) FROM AccVoucher"))
        ' Text that is not a date gives one more than the highest VoucherID in the whole table.
        Assert.Equal(CStr(CLng(max) + 1), vou.AddID("not a date"))
        Dim style As String = Par("accDateStyle")
        Try
            ' Style "E" writes the year as 2030 − 1911 = 119, so the number is 119 + 0503 + a
            ' five-digit sequence, giving 119050300001.
            SetPar("accDateStyle", "E")
            Assert.Equal("119050300001", vou.AddID("2030/5/3"))
            ' With style "E", an empty date uses today shifted back 1911 years, followed by five
            ' digits.
            Assert.Matches("^" & New ACCDAL.Utility().AutoDateToString(Date.Today.AddYears(-1911)) & "\d{5}$", vou.AddID(""))
            Assert.Equal(CStr(CLng(max) + 1), vou.AddID("not a date"))
        Finally
            ' The date style is a global setting and is put back even if an assertion fails.
            SetPar("accDateStyle", style)
        End Try
    End Sub

    ''' <summary>
    ''' Reads voucher and record-group lines with their names, then checks UpdateMaster and
    ''' CheckDuplicate on an existing voucher.
    ''' </summary>
    <Fact>
    Public Sub VoucherAndRecordLinesStatusAndDuplicates()
        Fresh()
        Voucher("203007010001", "3", #7/1/2030#, "5201001 V81 40 0", "5101001 V82 0 40")
        Exec("INSERT INTO AccRecord(RecordID, RecordName) VALUES ('V81', '八一群組')")
        Exec("INSERT INTO AccRecordDetail(RecordID, SEQ, ItemID, DepNo, DAmount, CAmount) VALUES ('V81', 1, '5120001', 'V82', 5, 0)")
        Dim vou As New ACCDAL.VOU100 With {.BegID = "203007010001", .EndID = "203007010001"}
        Assert.Equal({"1/5201001/租金支出/V81/八一部/40/0", "2/5101001/勞務收入/V82/八二部/0/40"},
                     Ids(vou.SelectVoucherDetail("203007010001").Tables(0).Select(), "SEQ", "ItemID", "ItemChineseName", "DepNo", "DepName", "DAmount", "CAmount"))
        ' A record group's lines are read with their names, like a voucher's.
        Assert.Equal({"1/5120001/暫收款/V82/八二部/5"}, Ids(vou.SelectRecordDetail("V81").Tables(0).Select(), "SEQ", "ItemID", "ItemChineseName", "DepNo", "DepName", "DAmount"))
        ' An unknown voucher id gives an empty table, not an error.
        Assert.Equal(0, vou.SelectVoucherDetail("203007019999").Tables(0).Rows.Count)

        Dim ds As DataSet = vou.CreateDataSet()
        ' With no change to the master row, UpdateMaster returns False; once Status is changed it
        ' returns True and writes the new value.
        Assert.False(vou.UpdateMaster(ds))
        ds.Tables("AccVoucher").Rows(0)("Status") = "2"
        Assert.True(vou.UpdateMaster(ds))
        Assert.Equal("2", Scalar("SELECT Status FROM AccVoucher WHERE VoucherID = '203007010001'"))
        ' The existing id is reported as taken (False) and the next id as free (True).
        Assert.False(vou.CheckDuplicate("203007010001"))
        Assert.True(vou.CheckDuplicate("203007010002"))
    End Sub

    ''' <summary>
    ''' Draft numbers are a three-digit year, mmdd and a three-digit sequence. GetVoucID continues
    ''' VoucMaster's numbers and GetVoucTempID continues VoucMasterTemp's.
    ''' </summary>
    <Fact>
    Public Sub DraftNumbersComeFromTheirTables()
        Fresh()
        ' VoucMaster holds 001 and 002 for that day, while the draft table holds only 001, so the
        ' two calls below must give different numbers.
        Exec("INSERT INTO VoucMaster(VoucID, VoucDate) VALUES ('1190501001', '119-05-01'), ('1190501002', '119-05-01')")
        Exec("INSERT INTO VoucMasterTemp(VoucID, VoucDate) VALUES ('1190501001', '119-05-01')")
        Dim helper As New ACCDAL.AccDataHelper
        Assert.Equal("1190501003", helper.GetVoucID("119-05-01"))
        ' The Date overload turns 2030-05-01 into year 119, so both forms give the same number.
        Assert.Equal("1190501003", helper.GetVoucID(#5/1/2030#))
        Assert.Equal("1190501002", helper.GetVoucTempID("119-05-01"))
        Assert.Equal("1190501002", helper.GetVoucTempID(#5/1/2030#))
        ' No row exists for 05-02, so the sequence starts at 001.
        Assert.Equal("1190502001", helper.GetVoucID(#5/2/2030#))
        Assert.Equal("1200502001", helper.GetVoucTempID("120-05-02"))
    End Sub

    ''' <summary>
    ''' The draft's date is built from its id: "1190801001" gives "119-08-01". Each line is "item
    ''' debit credit description" with whole amounts, numbered "001", "002", … and written with
    ''' ModUser V8M.
    ''' </summary>
    Private Shared Sub Draft(ByVal id As String, ByVal type As String, ByVal dr As Integer, ByVal cr As Integer, ByVal tranVoucID As String, ByVal ParamArray lines() As String)
        Exec("INSERT INTO VoucMasterTemp(VoucID, VoucDate, VoucDRAmount, VoucCRAmount, VoucType, TranVoucID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
             id, "119-" & id.Substring(3, 2) & "-" & id.Substring(5, 2), dr, cr, type, tranVoucID)
        For i As Integer = 0 To lines.Length - 1
            Dim p() As String = lines(i).Split(" "c)
            Exec("INSERT INTO VoucDetailTemp(VoucID, VoucItem, AccItemID, DRAmount, CRAmount, Description, ModUser) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'V8M')",
                 id, (i + 1).ToString("000"), p(0), CInt(p(1)), CInt(p(2)), p(3))
        Next
    End Sub

    ' Runs Transfer on the stored draft and returns "result/message boxes closed".
    Private Shared Function Transfer(ByVal type As String, ByVal id As String) As String
        ' For an id with no stored draft, a made-up master row is used so Transfer can still be
        ' called and its refusal checked.
        Dim master As DataTable = Table("SELECT * FROM VoucMasterTemp WHERE VoucID = @p0", id)
        If master.Rows.Count = 0 Then AddRow(master, "VoucID", id, "VoucDate", "119-08-09", "VoucDRAmount", 1, "VoucCRAmount", 1)
        Dim result As Boolean
        ' The result is set inside the lambda, so message boxes shown during Transfer are closed
        ' and counted.
        Dim closed As Integer = ClosingMessageBoxes(Sub() result = New ACCDAL.AccDataHelper().Transfer(type, master.Rows(0), Rows("SELECT * FROM VoucDetailTemp WHERE VoucID = @p0 ORDER BY VoucItem", id)))
        ' For example "True/1" means success with one message box closed.
        Return result & "/" & closed
    End Function

    ''' <summary>
    ''' Transfers a draft into VoucMaster/VoucDetail, refuses a second transfer, undoes it with
    ''' TransferBack, and transfers again.
    ''' </summary>
    <Fact>
    Public Sub DraftBecomesAFormalVoucherAndBack()
        Fresh()
        ' The principal set here is the UserNo expected on the formal master and on the added
        ' line.
        Call New ACCDAL.WinAppHelper().SetPrincipal("V8T")
        Draft("1190801001", "1", 500, 0, Nothing, "5101001 0 300 勞務", "5120001 0 200 暫收")
        ' The first transfer succeeds; the same draft is then refused. Each call closes one
        ' message box.
        Assert.Equal("True/1", Transfer("1", "1190801001"))
        Assert.Equal("False/1", Transfer("1", "1190801001"))
        ' The formal master keeps the draft's id and date, with type 1, both amounts 0 and UserNo
        ' V8T.
        Assert.Equal({"1190801001/119-08-01/0/0/1/V8T"}, Ids(Rows("SELECT * FROM VoucMaster WHERE VoucTempID = '1190801001'"), "VoucID", "VoucDate", "VoucDRAmount", "VoucCRAmount", "VoucType", "UserNo"))
        Dim formal() As DataRow = Rows("SELECT * FROM VoucDetail WHERE VoucID = '1190801001' ORDER BY VoucItem")
        ' The copied lines keep their ModUser V8M. A third line on 1111.0000 carries 500, which is
        ' 300 + 200 from the draft lines, under the principal V8T.
        Assert.Equal({"001/5101001/0/300/V8M", "002/5120001/0/200/V8M", "003/1111.0000/0/500/V8T"}, Ids(formal, "VoucItem", "AccItemID", "DRAmount", "CRAmount", "UserNo"))
        ' The added line's description joins the draft lines' descriptions with " ; " inside
        ' parentheses.
        Assert.Equal("(勞務 ; 暫收)", formal(2)("Description"))
        ' After the transfer, the draft master and both draft lines all record the formal voucher
        ' id.
        Assert.Equal({"1190801001", "1190801001", "1190801001"},
                     Ids(Rows("SELECT TranVoucID FROM VoucMasterTemp WHERE VoucID = '1190801001' UNION ALL SELECT TranVoucID FROM VoucDetailTemp WHERE VoucID = '1190801001'"), "TranVoucID"))

        ' Status is set on the draft so the check below shows TransferBack clears it as well as
        ' TranVoucID.
        Exec("UPDATE VoucMasterTemp SET Status = '1' WHERE VoucID = '1190801001'")
        Assert.True(New ACCDAL.AccDataHelper().TransferBack(Rows("SELECT * FROM VoucMaster WHERE VoucID = '1190801001'")(0), formal))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM VoucMasterTemp WHERE VoucID = '1190801001' AND (Status IS NOT NULL OR TranVoucID IS NOT NULL)")))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM VoucDetailTemp WHERE VoucID = '1190801001' AND TranVoucID IS NOT NULL")))
        ' The draft can be transferred again, and this time it records the next formal number,
        ' 1190801002.
        Assert.Equal("True/1", Transfer("1", "1190801001"))
        Assert.Equal("1190801002", Scalar("SELECT TranVoucID FROM VoucMasterTemp WHERE VoucID = '1190801001'"))
    End Sub

    ''' <summary>
    ''' A type 2 draft gains a 1111.0000 line and a type 0 draft is copied as it is. Drafts that
    ''' already carry a TranVoucID, or that do not exist, are refused.
    ''' </summary>
    <Fact>
    Public Sub TransferCashLinesAndRefusals()
        Fresh()
        ' A type 2 draft with one debit of 640.
        Draft("1190802001", "2", 0, 640, Nothing, "5201001 640 0 租金")
        Draft("1190802002", "0", 80, 80, Nothing, "5201001 80 0 甲", "5101001 0 80 乙")
        ' This draft already carries a TranVoucID, so its transfer must be refused.
        Draft("1190802003", "0", 10, 10, "1190802009", "5201001 10 0 丙")
        Assert.Equal("True/1", Transfer("2", "1190802001"))
        Assert.Equal("True/1", Transfer("0", "1190802002"))
        ' The type 2 draft gets a second line on 1111.0000 with 640 in debit; the balanced type 0
        ' draft keeps its two lines and gets none.
        Assert.Equal({"1190802001/001/5201001/640/0", "1190802001/002/1111.0000/640/0", "1190802002/001/5201001/80/0", "1190802002/002/5101001/0/80"},
                     Ids(Rows("SELECT * FROM VoucDetail WHERE VoucID LIKE '1190802%' ORDER BY VoucID, VoucItem"), "VoucID", "VoucItem", "AccItemID", "DRAmount", "CRAmount"))
        Assert.Equal({"1190802001/1190802001", "1190802002/1190802002"}, Ids(Rows("SELECT VoucID, VoucTempID FROM VoucMaster WHERE VoucID LIKE '1190802%' ORDER BY VoucID"), "VoucID", "VoucTempID"))

        Assert.Equal("False/1", Transfer("0", "1190802003"))
        ' No draft exists under this id, so Transfer runs on the made-up master with no lines and
        ' is refused.
        Assert.Equal("False/1", Transfer("0", "1190809009"))
        ' Refused transfers write no formal master, and leave the draft line's TranVoucID NULL.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM VoucMaster WHERE VoucTempID IN ('1190802003', '1190809009')")))
        Assert.Equal(DBNull.Value, Scalar("SELECT TranVoucID FROM VoucDetailTemp WHERE VoucID = '1190802003'"))
    End Sub

    ''' <summary>
    ''' Posts three vouchers with VouPost and checks the AccBalance month rows that posting writes
    ''' for each item and department.
    ''' </summary>
    <Fact>
    Public Sub PostingAddsVoucherLinesToBalances()
        Fresh()
        Call New ACCDAL.WinAppHelper().SetPrincipal("V8P")
        ' The cash and acc3353 item ids are read from settings, so the expectations follow
        ' whatever items are configured.
        Dim a3353 As String = Par("acc3353"), a1111 As String = Par("acc1111")
        Voucher("203007100001", "3", #7/10/2030#, a1111 & " V81 800 0", "5101001 V81 0 800")
        Voucher("203007200001", "2", #7/20/2030#, "5201001 V81 300 0")
        Voucher("203007250001", "1", #7/25/2030#, "5101001 V82 0 200")
        Dim helper As New ACCDAL.AccDataHelper
        ' One second of slack on each side allows for clock resolution when comparing the post
        ' time.
        Dim before As Date = Now.AddSeconds(-1)
        ' VouPost returns the posting user first and the posting time second.
        Dim result() As String = helper.VouPost("203007100001")
        Assert.Equal("V8P", result(0))
        Assert.InRange(CDate(result(1)), before, Now.AddSeconds(1))
        ' Posting sets Status to '2' and records the principal as AppUser.
        Assert.Equal({"2/V8P"}, Ids(Rows("SELECT Status, AppUser FROM AccVoucher WHERE VoucherID = '203007100001'"), "Status", "AppUser"))
        Assert.InRange(CDate(Scalar("SELECT AppDate FROM AccVoucher WHERE VoucherID = '203007100001'")), before, Now.AddSeconds(1))
        Assert.Equal("V8P", helper.VouPost("203007200001")(0))
        Assert.Equal("V8P", helper.VouPost("203007250001")(0))

        ' The payment takes 300 off cash, the receipt adds 200.
        Assert.Equal("800/300/500", Bal("2030", "07", a1111, "V81"))
        ' The acc3353 row for V81 collects both vouchers: 300 debit and 800 credit, net 800 − 300
        ' = 500.
        Assert.Equal("0/800/800", Bal("2030", "07", "5101001", "V81"))
        Assert.Equal("300/0/-300", Bal("2030", "07", "5201001", "V81"))
        Assert.Equal("300/800/500", Bal("2030", "07", a3353, "V81"))
        ' The receipt on V82 writes rows for its own item, for acc3353 and for cash, each of 200.
        Assert.Equal("0/200/200", Bal("2030", "07", "5101001", "V82"))
        Assert.Equal("0/200/200", Bal("2030", "07", a3353, "V82"))
        Assert.Equal("200/0/200", Bal("2030", "07", a1111, "V82"))

        ' Posting a voucher again, or an unknown id, returns Nothing first and leaves the balances
        ' as they were.
        Assert.Null(helper.VouPost("203007100001")(0))
        Assert.Null(helper.VouPost("203007109999")(0))
        Assert.Equal("800/300/500", Bal("2030", "07", a1111, "V81"))
    End Sub

    ''' <summary>
    ''' autoFundVou turns a deposit (I) or withdrawal (O) slip into a type 3 voucher dated on the
    ''' slip, and writes the voucher id back to the slip.
    ''' </summary>
    <Fact>
    Public Sub BankSlipsBecomeVouchers()
        Fresh()
        ' Both slips use K81, whose item is 5110001, so that item appears on the vouchers
        ' alongside the slip's own item.
        Exec("INSERT INTO BankFund(Type, FundID, FundDate, AccountID, ItemID, DepNo, Amount, Notes, SysUser, SysDate) VALUES " &
             "('I', 'F801', '2030-08-01', 'K81', '5120001', 'V81', 1200, '存入', 'V8F', '2030-08-01'), ('O', 'F802', '2030-08-01', 'K81', '5201001', 'V82', 300, '提出', 'V8F', '2030-08-01')")
        Dim helper As New ACCDAL.AccDataHelper
        ' Both slips are dated 2030-08-01, so the numbers are 20300801 plus sequence 0001 and then
        ' 0002.
        Assert.Equal("203008010001", helper.autoFundVou("I", "F801"))
        Assert.Equal("203008010002", helper.autoFundVou("O", "F802"))
        Assert.Equal({"203008010001/3/1/V8F/1200/轉自銀行存款單-F801", "203008010002/3/1/V8F/300/轉自銀行提款單-F802"},
                     Ids(Rows("SELECT * FROM AccVoucher WHERE VoucherID LIKE '20300801%' ORDER BY VoucherID"), "VoucherID", "VoucherType", "Status", "SysUser", "Amount", "Source"))
        ' A deposit debits the bank's item and credits the slip's item; a withdrawal does the
        ' reverse. Number holds the FundID and Notes holds the slip's notes.
        Assert.Equal({"203008010001/1/5110001/V81/1200/0/F801/存入", "203008010001/2/5120001/V81/0/1200/F801/存入",
                      "203008010002/1/5201001/V82/300/0/F802/提出", "203008010002/2/5110001/V82/0/300/F802/提出"},
                     Ids(Rows("SELECT * FROM AccVoucherDetail WHERE VoucherID LIKE '20300801%' ORDER BY VoucherID, SEQ"), "VoucherID", "SEQ", "ItemID", "DepNo", "DAmount", "CAmount", "Number", "Notes"))
        Assert.Equal({"F801/203008010001", "F802/203008010002"}, Ids(Rows("SELECT FundID, VoucherID FROM BankFund WHERE FundID LIKE 'F8%' ORDER BY FundID"), "FundID", "VoucherID"))

        ' A slip already converted, and an unknown slip, both return Nothing, so the voucher count
        ' stays at 2.
        Assert.Null(helper.autoFundVou("I", "F801"))
        Assert.Null(helper.autoFundVou("O", "F809"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM AccVoucher WHERE VoucherID LIKE '20300801%'")))
    End Sub

    ''' <summary>
    ''' BankAccountBal adds R rows and takes off P rows from each account's EndBalance; deleting a
    ''' kind 3 movement of a paid payable bill also takes its amount off.
    ''' </summary>
    <Fact>
    Public Sub BankBalanceAddsReceivablesAndTakesOffPayables()
        Fresh()
        Dim t As New DataTable
        t.Columns.Add("Type") : t.Columns.Add("AccountID") : t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add("R", "K81", 100D) : t.Rows.Add("P", "K81", 30D) : t.Rows.Add("R", "", 50D)
        Dim helper As New ACCDAL.AccDataHelper
        ' With a blank account the third row changes nothing: 1000 + 100 − 30 = 1070.
        helper.BankAccountBal(t.DefaultView)
        Assert.Equal(1070D, EndBalance())
        t.Rows(1)("AccountID") = DBNull.Value
        ' A NULL account shows one message box. The balance rises by only 100 (1070 → 1170), so
        ' the R row for K81 is applied again while the NULL and blank rows are not.
        Assert.Equal(1, ClosingMessageBoxes(Sub() helper.BankAccountBal(t.DefaultView)))
        Assert.Equal(1170D, EndBalance())

        ' A paid payable's kind 3 movement, deleted, takes its amount off the account.
        Dim bil As New ACCDAL.BIL100 With {.Type = "P", .BegID = "BL8", .EndID = "BL8"}
        Dim ds As DataSet = bil.CreateDataSet()
        AddRow(ds.Tables("AccBilling"), "Type", "P", "BillingID", "BL821", "BillingDate", #9/3/2030#, "SupplierID", "S81", "AccountID", "K81", "Amount", 250D, "Status", "3")
        AddRow(ds.Tables("AccBillingDetail"), "Type", "P", "BillingID", "BL821", "Kind", "3", "MoveDate", #9/30/2030#)
        ' The bill and its movement are saved first so that the delete below is a real delete of a
        ' stored row.
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        ds.Tables("AccBillingDetail").Rows(0).Delete()
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        ' Deleting the kind 3 movement of a paid payable takes 250 off: 1170 − 250 = 920.
        Assert.Equal(920D, EndBalance())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccBillingDetail WHERE BillingID = 'BL821'")))
    End Sub

    ''' <summary>
    ''' Adds two receivable bills with movements through BIL100, reloads them by id and by date
    ''' range, and checks changes, deletions and their effect on K81's balance.
    ''' </summary>
    <Fact>
    Public Sub BillsAreLoadedAddedChangedAndDeleted()
        Fresh()
        Dim bil As New ACCDAL.BIL100 With {.Type = "R", .BegID = "BL8", .EndID = "BL8"}
        Dim ds As DataSet = bil.CreateDataSet()
        Assert.Equal(0, ds.Tables("AccBilling").Rows.Count)
        For Each b In {"BL801 2030/9/1 400", "BL802 2030/9/15 900"}
            Dim p() As String = b.Split(" "c)
            AddRow(ds.Tables("AccBilling"), "Type", "R", "BillingID", p(0), "BillingDate", CDate(p(1)), "CustomerID", "C81", "AccountID", "K81",
                "DueDate", CDate(p(1)).AddMonths(1), "Amount", CDec(p(2)), "DepNo", "V81", "Status", "1", "Notes", "票" & p(0))
            ' Each bill gets a kind 1 movement on its bill date; BL801 also gets a kind 3 movement
            ' below.
            AddRow(ds.Tables("AccBillingDetail"), "Type", "R", "BillingID", p(0), "Kind", "1", "MoveDate", CDate(p(1)))
        Next
        AddRow(ds.Tables("AccBillingDetail"), "Type", "R", "BillingID", "BL801", "Kind", "3", "MoveDate", #10/1/2030#, "VoucherID", "203010010001")
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        ' CheckBillingID is per type: BL801 is taken for R (False) and still free for P (True).
        Assert.False(bil.CheckBillingID("R", "BL801"))
        Assert.True(bil.CheckBillingID("P", "BL801"))

        ' A range from BL802 to BL8 returns only BL802, with customer, department and bank fields
        ' joined in.
        bil = New ACCDAL.BIL100 With {.Type = "R", .BegID = "BL802", .EndID = "BL8"}
        ds = bil.CreateDataSet()
        Assert.Equal({"BL802/八一客戶/八一部/B81/81-001/八一銀行/900"}, Ids(ds.Tables("AccBilling").Select(), "BillingID", "CustomerAttribName", "DepName", "AcBankID", "AcNo", "AcBNM", "Amount"))
        Assert.Equal({"BL802/1/未兌"}, Ids(ds.Tables("AccBillingDetail").Select(), "BillingID", "Kind", "MoveKind"))
        ' The range 8/1 to 9/10 covers only BL801 (dated 9/1), and both of its movements come with
        ' it in kind order.
        bil = New ACCDAL.BIL100 With {.Type = "R", .BegDate = "2030/8/1", .EndDate = "2030/9/10"}
        ds = bil.CreateDataSet()
        Assert.Equal({"BL801"}, Ids(ds.Tables("AccBilling").Select(), "BillingID"))
        Assert.Equal({"1/未兌", "3/兌現"}, Ids(ds.Tables("AccBillingDetail").Select(), "Kind", "MoveKind"))

        Dim bill As DataRow = ds.Tables("AccBilling").Rows(0)
        ' A change to the master and a change to a movement are both saved by one UpdateData call.
        bill("Amount") = 450D
        bill.GetChildRows("MasterDetail")(0)("Notes") = "收票"
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        Assert.Equal(450D, CDec(Scalar("SELECT Amount FROM AccBilling WHERE Type = 'R' AND BillingID = 'BL801'")))
        Assert.Equal("收票", Scalar("SELECT Notes FROM AccBillingDetail WHERE BillingID = 'BL801' AND Kind = '1'"))

        ' Child row 1 is the kind 3 movement. Deleting it on a receivable adds the bill's current
        ' 450 to K81: 1000 + 450 = 1450.
        bill.GetChildRows("MasterDetail")(1).Delete()
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        Assert.Equal(1450D, EndBalance())
        Assert.Equal({"1"}, Ids(Rows("SELECT Kind FROM AccBillingDetail WHERE BillingID = 'BL801'"), "Kind"))

        ' UpdateMaster returns False while the master row is unchanged, and True once Status is
        ' changed.
        Assert.False(bil.UpdateMaster(ds))
        bill("Status") = "2"
        Assert.True(bil.UpdateMaster(ds))
        Assert.Equal("2", Scalar("SELECT Status FROM AccBilling WHERE BillingID = 'BL801'"))
        ' Deleting the bill removes its remaining movement, frees the id, and leaves the balance
        ' at 1450.
        bill.Delete()
        Assert.True(bil.UpdateData(ds), bil.GetMessage(True))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccBillingDetail WHERE BillingID = 'BL801'")))
        Assert.True(bil.CheckBillingID("R", "BL801"))
        Assert.Equal(1450D, EndBalance())
    End Sub

    ''' <summary>
    ''' SelectBilling and SelectData.CreateDataSet list bills by type, account and state with
    ''' accDays set to 11; GetData then reads movements and a bill's values.
    ''' </summary>
    <Fact>
    Public Sub BillsDueAndByAccountAndTheirLookups()
        Fresh()
        ' accDays is a global setting, so its value is saved and put back in the Finally block.
        Dim days As String = Par("accDays")
        Try
            SetPar("accDays", "11")
            ' Each string is "id type status days", and the due date is today plus that many days.
            For Each b In {"BL811 R 1 11", "BL812 P 2 11", "BL813 R 2 7", "BL814 P 1 7", "BL815 R 3 11"}
                Dim p() As String = b.Split(" "c)
                Exec("INSERT INTO AccBilling(Type, BillingID, BillingDate, CustomerID, SupplierID, AccountID, DueDate, Amount, Status) VALUES (@p0, @p1, @p2, 'C81', 'S81', 'K81', @p3, 400, @p4)",
                     p(1), p(0), Date.Today, Date.Today.AddDays(CInt(p(3))), p(2))
            Next
            ' Only this file's BL8 rows are kept, sorted by id, because other bills may exist.
            Dim mine = Function(ds As DataSet) Ids(ds.Tables("AccBilling").Select("BillingID LIKE 'BL8*'", "BillingID"), "BillingID", "BillingType", "Name", "State")
            Dim data As New ACCDAL.SelectData
            Dim due As DataSet = data.SelectBilling()
            ' The due list holds BL811 (R, status 1) and BL812 (P, status 2) due in 11 days.
            ' BL815, also due in 11 days but with status 3, and the 7-day bills are not listed.
            Assert.Equal({"BL811/應收/八一客戶/未兌", "BL812/應付/八一廠商/託收"}, mine(due))
            ' DueDate comes back as text in yyyy/MM/dd form.
            Assert.Equal(Date.Today.AddDays(11).ToString("yyyy/MM/dd"), due.Tables(0).Select("BillingID = 'BL811'")(0)("DueDate"))
            Assert.Equal({"BL811/應收/八一客戶/未兌"}, mine(data.CreateDataSet("R", "")))
            ' With account K81 the lists hold the 7-day bills instead: BL813 for R and BL814 for
            ' P.
            Assert.Equal({"BL813/應收/八一客戶/託收"}, mine(data.CreateDataSet("R", "K81")))
            Assert.Equal({"BL814/應付/八一廠商/未兌"}, mine(data.CreateDataSet("P", "K81")))
        Finally
            SetPar("accDays", days)
        End Try

        ' BL811 gets movements under both R and P, so the lookups below must filter by type.
        Exec("INSERT INTO AccBillingDetail(Type, BillingID, Kind, MoveDate) VALUES ('R', 'BL811', '1', '2030-09-01'), ('R', 'BL811', '2', '2030-09-05'), ('P', 'BL811', '1', '2030-09-01')")
        Dim look As New ACCDAL.GetData
        ' An empty kind returns every R movement of the bill; kind "2" returns only that one.
        Assert.Equal({"1/未兌", "2/託收"}, Ids(look.SelectBillingDetail("R", "BL811", "").Tables(0).Select(), "Kind", "MoveKind"))
        Assert.Equal({"R/2"}, Ids(look.SelectBillingDetail("R", "BL811", "2").Tables(0).Select(), "Type", "Kind"))
        ' Positions checked: 0 id, 1 counterparty id, 2 its name, 3 due date, 4 amount, 5 account
        ' and 7 status; position 6 is not checked.
        Dim v() As String = look.GetBillingValue("R", "BL811")
        Assert.Equal({"BL811", "C81", "八一客戶", Date.Today.AddDays(11).ToString("yyyy/MM/dd"), "K81", "1"}, {v(0), v(1), v(2), v(3), v(5), v(7)})
        Assert.Equal(400D, CDec(v(4)))
        Assert.Equal("八一廠商", look.GetBillingValue("P", "BL812")(2))
        ' An unknown bill gives Nothing in the first position.
        Assert.Null(look.GetBillingValue("R", "BL819")(0))
    End Sub

    ''' <summary>
    ''' Closes year 2031: its vouchers are posted into month rows, its closing balances become 2032
    ''' opening rows, its vouchers are deleted, and accYear and accCloseDate move on.
    ''' </summary>
    <Fact>
    Public Sub YearEndCloseCarriesBalancesIntoTheNextYear()
        Fresh()
        Dim a3351 As String = Par("acc3351"), a3353 As String = Par("acc3353"), a1111 As String = Par("acc1111")
        ' accYear and accCloseDate are global, so both are restored in Finally.
        Dim year As String = Par("accYear"), closeDate As String = Par("accCloseDate")
        Try
            ' Opening rows for 2031 give cash 5000 in debit and acc3351 5000 in credit on V81.
            SetPar("accYear", "2031")
            Exec("INSERT INTO AccBalance(Year, Mon, ItemID, DepNo, DAMT, CAMT, Bal) VALUES ('2031', '00', @p0, 'V81', 5000, 0, 5000), ('2031', '00', @p1, 'V81', 0, 5000, -5000)", a1111, a3351)
            Voucher("203011020001", "3", #11/2/2030#, a1111 & " V81 50 0", "5101001 V81 0 50")
            Voucher("203103100001", "3", #3/10/2031#, a1111 & " V81 1000 0", "5101001 V81 0 1000")
            Voucher("203105200001", "3", #5/20/2031#, "5201001 V81 300 0", a1111 & " V81 0 300")
            Voucher("203106010001", "1", #6/1/2031#, "5101001 V82 0 200")
            ' The May voucher is posted before the close, so the close must not post it a second
            ' time.
            Assert.NotNull(New ACCDAL.AccDataHelper().VouPost("203105200001")(0))

            ' A line without an item stops the close: its message comes back, nothing is cleared and the year stays.
            Exec("INSERT INTO AccVoucher(VoucherID, VoucherType, VoucherDate, Status) VALUES ('203104010001', '3', '2031-04-01', '1')")
            ' This line has no ItemID.
            Exec("INSERT INTO AccVoucherDetail(VoucherID, SEQ, DepNo, DAmount, CAmount) VALUES ('203104010001', 1, 'V81', 10, 0)")
            Dim close As New ACCDAL.CSAccounting With {.EndDate = "2031/12/31", .Type = "1"}
            ' A non-empty return is the close's error message; all four 2031 vouchers, including
            ' the bad one, are still there.
            Assert.NotEqual("", close.CreateDataset())
            Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM AccVoucher WHERE VoucherID LIKE '2031%'")))
            Exec("DELETE FROM AccVoucherDetail WHERE VoucherID = '203104010001'")
            Exec("DELETE FROM AccVoucher WHERE VoucherID = '203104010001'")

            ' A new CSAccounting instance is used for the successful close.
            close = New ACCDAL.CSAccounting With {.EndDate = "2031/12/31", .Type = "1"}
            Assert.Equal("2031", close.GetAccYear())
            ' An empty return means the close succeeded.
            Assert.Equal("", close.CreateDataset())
            Assert.Equal({"1000/0/1000", "0/1000/1000", "0/1000/1000"}, {Bal("2031", "03", a1111, "V81"), Bal("2031", "03", "5101001", "V81"), Bal("2031", "03", a3353, "V81")})
            ' The May voucher, already posted, appears once: 300, not 600.
            Assert.Equal({"300/0/-300", "0/300/-300", "300/0/-300"}, {Bal("2031", "05", "5201001", "V81"), Bal("2031", "05", a1111, "V81"), Bal("2031", "05", a3353, "V81")})
            Assert.Equal({"0/200/200", "0/200/200", "200/0/200"}, {Bal("2031", "06", "5101001", "V82"), Bal("2031", "06", a3353, "V82"), Bal("2031", "06", a1111, "V82")})
            ' Cash for V81 opens 2032 at 5000 + 1000 − 300 = 5700, excluding the 2030 voucher's
            ' 50; acc3351 takes the opposite, −5700. V82 gets 200 and −200, while acc3353 and the
            ' revenue item get no opening row.
            Assert.Equal({"5700/0/5700", "0/5700/-5700", "200/0/200", "0/200/-200", "none", "none"},
                         {Bal("2032", "00", a1111, "V81"), Bal("2032", "00", a3351, "V81"), Bal("2032", "00", a1111, "V82"), Bal("2032", "00", a3351, "V82"), Bal("2032", "00", a3353, "V81"), Bal("2032", "00", "5101001", "V81")})
            ' Each department's openings balance.
            Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM (SELECT DepNo FROM AccBalance WHERE Year = '2032' AND Mon = '00' AND DepNo LIKE 'V8%' GROUP BY DepNo HAVING SUM(DAMT - CAMT) <> 0) x")))
            ' After the close the year reads 2032, and accCloseDate holds the EndDate given.
            Assert.Equal("2032", close.GetAccYear())
            Assert.Equal(#12/31/2031#, CDate(Par("accCloseDate")))
            Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccVoucher WHERE VoucherID LIKE '2031%'")))
            Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccVoucherDetail WHERE VoucherID LIKE '2031%'")))

            ' The year before stays: its vouchers, no month rows written for them, and none posted after the close.
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM AccVoucherDetail WHERE VoucherID = '203011020001'")))
            ' The 2030 voucher left in place gets no month row from the close.
            Assert.Equal("none", Bal("2030", "11", "5101001", "V81"))
            ' Posting the 2030 voucher after the close returns Nothing and writes no month row.
            Assert.Null(New ACCDAL.AccDataHelper().VouPost("203011020001")(0))
            Assert.Equal("none", Bal("2030", "11", "5101001", "V81"))
        Finally
            ' The year and close date are put back. The 2031–2032 balance rows are left for the
            ' next Fresh to remove.
            SetPar("accYear", year)
            SetPar("accCloseDate", closeDate)
        End Try
    End Sub

End Class
