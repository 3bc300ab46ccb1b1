' Reports (PRT100-PRT190) and the purchase and delivery checks (TLReport), on vouchers and balances
' of 2028 in departments P91-P93 that each test makes afresh.
Public Class ReportTests

    ''' <summary>
    ''' The constructor inserts these three items fresh. A range from Asset to Expense covers all
    ''' three because their IDs sort as 1…, 4… and 7….
    ''' </summary>
    Private Const Asset As String = "1901001", Income As String = "4928001", Expense As String = "7928001"
    ''' <summary>
    ''' The cash item ID is read from the parameter lookup at construction rather than fixed, so
    ''' every expected cash line is built with string interpolation.
    ''' </summary>
    Private ReadOnly Cash As String = New ACCDAL.Utility().GetParValue("acc1111")

    ' Vouchers: receipt 01-10, payment 01-20 (two departments), transfer 02-05, receipt 03-01.
    ' Posted balances: months 01-04 of 2028.
    Public Sub New()
        ' Clears the 2028 vouchers, the P9 balances, the TP9 and TD9 documents and their party
        ' rows, then the items and departments. Each detail table is cleared before its header
        ' table.
        For Each sql As String In {"DELETE FROM AccVoucherDetail WHERE VoucherID LIKE '2028%'", "DELETE FROM AccVoucher WHERE VoucherID LIKE '2028%'",
                                   "DELETE FROM AccBalance WHERE Year = '2028' AND DepNo LIKE 'P9%'",
                                   "DELETE FROM PurchaseDetail WHERE PurchaseID LIKE 'TP9%'", "DELETE FROM Purchase WHERE PurchaseID LIKE 'TP9%'",
                                   "DELETE FROM DeliveryDetail WHERE DeliveryID LIKE 'TD9%'", "DELETE FROM Delivery WHERE DeliveryID LIKE 'TD9%'",
                                   "DELETE FROM Supplier WHERE SupplierID = 'TP9S'", "DELETE FROM Customer WHERE CustomerID = 'TD9C'",
                                   "DELETE FROM AccItem WHERE ItemID IN ('1901001', '4928001', '7928001')",
                                   "DELETE FROM Department WHERE DepNo IN ('P91', 'P92', 'P93')"}
            Exec(sql)
        Next
        ' Item and department names are seeded so that the reports' name columns, such as
        ' ItemChineseName and DepName, have known values.
        Exec("INSERT INTO AccItem(ItemID, ItemChineseName) VALUES (@p0, '存出保證金'), (@p1, '銷貨收入'), (@p2, '文具用品')", Asset, Income, Expense)
        Exec("INSERT INTO Department(DepNo, DepName) VALUES ('P91', '一課'), ('P92', '二課'), ('P93', '三課')")
        ' In the WithCash test, type 3 gets no cash lines while types 1 and 2 do.
        Voucher("2028010001", "1", #1/10/2028#, Income, "P91", 0, 1000)
        ' The payment voucher has two lines, P91 300 and P92 100, which gives the department and
        ' ledger tests their split.
        Voucher("2028010002", "2", #1/20/2028#, Expense, "P91", 300, 0, Expense, "P92", 100, 0)
        Voucher("2028020001", "3", #2/5/2028#, Asset, "P92", 500, 0, Income, "P92", 0, 500)
        Voucher("2028030001", "1", #3/1/2028#, Income, "P93", 0, 200)
        ' Each record is month, item, department, debit and credit, split into a string array.
        For Each b As String() In From t In {"01 4928001 P91 0 1000", "01 7928001 P91 300 0", "01 1901001 P91 2000 0", "02 4928001 P92 0 500",
                                              "02 1901001 P92 500 0", "03 4928001 P93 0 200", "04 4928001 P91 0 50"} Select t.Split(" "c)
            ' Bal is debit minus credit for the asset item and credit minus debit for every other
            ' item. The asset row gives 2000, the January expense debit of 300 gives -300, and the
            ' February income credit of 500 gives 500.
            Exec("INSERT INTO AccBalance(Year, Mon, ItemID, DepNo, DAMT, CAMT, Bal) VALUES ('2028', @p0, @p1, @p2, @p3, @p4, @p5)",
                 b(0), b(1), b(2), CDec(b(3)), CDec(b(4)), If(b(1) = Asset, 1, -1) * (CDec(b(3)) - CDec(b(4))))
        Next
    End Sub

    ' lines: ItemID, DepNo, DAmount, CAmount for each line in turn.
    Private Shared Sub Voucher(ByVal id As String, ByVal type As String, ByVal day As Date, ByVal ParamArray lines() As Object)
        Exec("INSERT INTO AccVoucher(VoucherID, VoucherType, VoucherDate, Status) VALUES (@p0, @p1, @p2, '1')", id, type, day)
        ' Lines come in groups of four, so SEQ is i \ 4 + 1; the two-line payment voucher gets SEQ
        ' 1 and 2.
        For i As Integer = 0 To lines.Length - 1 Step 4
            ' @p0 is bound twice, so each line's Notes holds its voucher ID.
            Exec("INSERT INTO AccVoucherDetail(VoucherID, SEQ, ItemID, DepNo, Notes, DAmount, CAmount) VALUES (@p0, @p1, @p2, @p3, @p0, @p4, @p5)",
                 id, i \ 4 + 1, lines(i), lines(i + 1), lines(i + 2), lines(i + 3))
        Next
    End Sub

    ' Runs a report; it must show no message box.
    Private Shared Function Run(ByVal report As Func(Of DataSet)) As DataSet
        ' ds is assigned inside the lambda so that the report's result outlives the call. The
        ' assertion expects ClosingMessageBoxes to return zero.
        Dim ds As DataSet = Nothing
        Assert.Equal(0, ClosingMessageBoxes(Sub() ds = report()))
        Return ds
    End Function

    ' Each row as its columns' values joined by spaces (amounts without trailing zeros), sorted.
    Private Shared Function Lines(ByVal table As DataTable, ByVal ParamArray columns() As String) As String()
        ' An ordinal sort makes the output independent of both the report's row order and the
        ' culture; Same sorts the expected side the same way.
        Return table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", columns.Select(Function(c) Show(r(c))))).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
    End Function

    Private Shared Function Show(ByVal value As Object) As String
        ' Decimal and Double values are formatted invariantly with at most two decimals and no
        ' trailing zeros, so 1500.00 becomes "1500" and -300 stays "-300". DBNull shows as "-",
        ' and anything else shows as its trimmed string.
        If TypeOf value Is Decimal OrElse TypeOf value Is Double Then Return CDec(value).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        Return If(IsDBNull(value), "-", CStr(value).Trim)
    End Function

    Private Shared Sub Same(ByVal expected() As String, ByVal actual() As String)
        ' Only the expected array is sorted here. The actual array must already be sorted, which
        ' holds for the output of Lines and for filtered subsets of it.
        Assert.Equal(expected.OrderBy(Function(s) s, StringComparer.Ordinal).ToArray, actual)
    End Sub

    <Fact>
    Public Sub VoucherLinesReport()
        ' ID bounds equal to the year prefix act as a range over all of that year's vouchers. The
        ' date bounds span the whole year, so all six voucher lines come back.
        Dim report As New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}
        ' The Type column shows one label per voucher type, so the two type-1 receipts share
        ' theirs.
        Same({"2028010001 1 銷貨收入 一課 0 1000 現收", "2028010002 1 文具用品 一課 300 0 現支", "2028010002 2 文具用品 二課 100 0 現支",
              "2028020001 1 存出保證金 二課 500 0 轉帳", "2028020001 2 銷貨收入 二課 0 500 轉帳", "2028030001 1 銷貨收入 三課 0 200 現收"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("AccVoucherDetail"), "VoucherID", "SEQ", "ItemChineseName", "DepName", "DAmount", "CAmount", "Type"))
    End Sub

    <Fact>
    Public Sub VoucherLinesFollowRangesAndAddCashLines()
        ' Reduces each row to VoucherID/SEQ and removes duplicates, so only which lines appear is
        ' checked.
        Dim ids As Func(Of ACCDAL.PRT100, String()) =
            Function(report) Run(AddressOf report.CreateDataSet).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VoucherID")) & "/" & CStr(r("SEQ"))).Distinct.OrderBy(Function(s) s).ToArray
        ' Full IDs as bounds are inclusive at both ends, giving the two middle vouchers and all
        ' their lines.
        Assert.Equal({"2028010002/1", "2028010002/2", "2028020001/1", "2028020001/2"}, ids(New ACCDAL.PRT100 With {.BegID = "2028010002", .EndID = "2028020001"}))
        ' A date window from mid-January to the end of February selects the same two vouchers by
        ' date instead of by ID.
        Assert.Equal({"2028010002/1", "2028010002/2", "2028020001/1", "2028020001/2"}, ids(New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .BegDate = "2028/1/15", .EndDate = "2028/2/29"}))
        ' Type 3 leaves only the transfer. Department P92 keeps the second payment line and both
        ' transfer lines.
        Assert.Equal({"2028020001/1", "2028020001/2"}, ids(New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .Type = "3"}))
        Assert.Equal({"2028010002/2", "2028020001/1", "2028020001/2"}, ids(New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .BegNo = "P92", .EndNo = "P92"}))

        ' With cash: each line of a receipt or payment voucher also appears on the cash item, sides swapped.
        Dim cashLines = Function(report As ACCDAL.PRT100) Lines(Run(AddressOf report.CreateDataSet).Tables(0), "VoucherID", "SEQ", "ItemID", "DepNo", "DAmount", "CAmount")
        ' With WithCash, each line of a type 1 or type 2 voucher gets a matching cash line on the
        ' same department with debit and credit swapped. The transfer gets none, so six voucher
        ' lines plus four cash lines make ten.
        Dim all() As String = cashLines(New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .BegDate = "2028/1/1", .EndDate = "2028/12/31", .WithCash = True})
        Assert.Equal(10, all.Length)
        Same({$"2028010001 1 {Cash} P91 1000 0", $"2028010002 1 {Cash} P91 0 300", $"2028010002 2 {Cash} P92 0 100", $"2028030001 1 {Cash} P93 200 0"},
             all.Where(Function(s) s.Split(" "c)(2) = Cash).ToArray)
        ' Type 2 with cash keeps the two payment lines and their two credit-side cash
        ' counterparts.
        Same({"2028010002 1 7928001 P91 300 0", "2028010002 2 7928001 P92 100 0", $"2028010002 1 {Cash} P91 0 300", $"2028010002 2 {Cash} P92 0 100"},
             cashLines(New ACCDAL.PRT100 With {.BegID = "2028", .EndID = "2028", .Type = "2", .WithCash = True}))
    End Sub

    <Fact>
    Public Sub CashJournalListsReceiptsAndPayments()
        ' BegNo and EndNo of "P9" act as a department prefix covering P91 to P93. The January
        ' receipt and both payment lines appear, and the transfer never does.
        Dim report As New ACCDAL.PRT110 With {.BegDate = "2028/1/1", .EndDate = "2028/2/29", .BegNo = "P9", .EndNo = "P9"}
        Same({"2028010001 4928001 0 1000", "2028010002 7928001 300 0", "2028010002 7928001 100 0"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "VoucherID", "ItemID", "DAmount", "CAmount"))
        report = New ACCDAL.PRT110 With {.BegDate = "2028/1/1", .EndDate = "2028/2/29", .BegNo = "P92", .EndNo = "P92"}
        ' Department P92 leaves only the 100 payment line.
        Same({"2028010002 100"}, Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "VoucherID", "DAmount"))
        ' With only BegDate set, the range is open-ended. From February on, the March receipt of
        ' 200 is the only cash line, because the transfer is excluded as before.
        report = New ACCDAL.PRT110 With {.BegDate = "2028/2/1", .BegNo = "P9", .EndNo = "P9"}
        Same({"2028030001 200"}, Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "VoucherID", "CAmount"))
        TwiceOnOnePooledConnection(New ACCDAL.PRT110, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub LedgerRunsABalanceFromTheOpening()
        ' Each ledger row carries the opening balance before the range and the running balance
        ' after that line.
        Dim ledger = Function(report As ACCDAL.PRT120) Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "VoucherID", "DAmount", "CAmount", "BegBal", "Bal")
        ' For income across P9 over the year, the opening is 0, and the credits of 1000, 500 and
        ' 200 give 1000, 1500 and 1700.
        Same({"2028010001 0 1000 0 1000", "2028020001 0 500 0 1500", "2028030001 0 200 0 1700"},
             ledger(New ACCDAL.PRT120 With {.BegID = Income, .EndID = Income, .BegNo = "P9", .EndNo = "P9", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}))
        TwiceOnOnePooledConnection(New ACCDAL.PRT120, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub LedgerFollowsDatesDepartmentsAndCashLines()
        Dim ledger = Function(report As ACCDAL.PRT120) Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "VoucherID", "BegBal", "Bal")
        ' Starting in February, the January credit of 1000 becomes the opening balance, and the
        ' running balance continues from it to 1500 and 1700.
        Same({"2028020001 1000 1500", "2028030001 1000 1700"}, ledger(New ACCDAL.PRT120 With {.BegID = Income, .EndID = Income, .BegNo = "P9", .EndNo = "P9", .BegDate = "2028/2/1"}))
        ' Limiting the departments to P92 and P93 drops the P91 January line, giving 500 and then
        ' 700.
        Same({"2028020001 0 500", "2028030001 0 700"}, ledger(New ACCDAL.PRT120 With {.BegID = Income, .EndID = Income, .BegNo = "P92", .EndNo = "P93", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}))
        ' Here the expense debits lower the running balance: 300 and then 100 give -300 and -400.
        Same({"2028010002 0 -300", "2028010002 0 -400"}, ledger(New ACCDAL.PRT120 With {.BegID = Expense, .EndID = Expense, .BegNo = "P9", .EndNo = "P9", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}))
        ' The cash item's lines come from receipts and payments: +1000, -300, -100 and +200 give
        ' 1000, 700, 600 and 800. The transfer adds nothing.
        Same({"2028010001 0 1000", "2028010002 0 700", "2028010002 0 600", "2028030001 0 800"},
             ledger(New ACCDAL.PRT120 With {.BegID = Cash, .EndID = Cash, .BegNo = "P9", .EndNo = "P9", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}))
    End Sub

    <Fact>
    Public Sub ItemTotalsPerItemAndPerDepartment()
        ' Totals per item from February on. The asset's BegBal is expected to be 0 even though
        ' 2000 is posted in its January balance row, so the opening follows the voucher lines.
        ' Income opens at 1000 and adds 700 to end at 1700; the expense opens at -400 with no
        ' movement.
        Dim report As New ACCDAL.PRT130 With {.BegID = Asset, .EndID = Expense, .BegNo = "P9", .EndNo = "P9", .BegDate = "2028/2/1", .EndDate = "2028/12/31"}
        Same({"1901001 0 500 0 500", "4928001 1000 0 700 1700", "7928001 -400 0 0 -400"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("VouCash"), "ItemID", "BegBal", "DAmount", "CAmount", "EndBal"))
        report.BegID = Income
        report.EndID = Income
        ' CreateDataSet2 splits the same totals by department. P91's January credit is its
        ' opening, while P92 and P93 have only period credits.
        Same({"4928001 P91 1000 0 0 1000", "4928001 P92 0 0 500 500", "4928001 P93 0 0 200 200"},
             Lines(Run(AddressOf report.CreateDataSet2).Tables("VouCash"), "ItemID", "DepNo", "BegBal", "DAmount", "CAmount", "EndBal"))
        ' An empty EndDate leaves the range open, and starting in January moves P91's 1000 from
        ' the opening into the period credits.
        report.BegDate = "2028/1/1"
        report.EndDate = ""
        Same({"4928001 P91 0 0 1000 1000", "4928001 P92 0 0 500 500", "4928001 P93 0 0 200 200"},
             Lines(Run(AddressOf report.CreateDataSet2).Tables("VouCash"), "ItemID", "DepNo", "BegBal", "DAmount", "CAmount", "EndBal"))
        TwiceOnOnePooledConnection(New ACCDAL.PRT130, Sub(r) r.CreateDataSet())
        TwiceOnOnePooledConnection(New ACCDAL.PRT130, Sub(r) r.CreateDataSet2())
    End Sub

    <Fact>
    Public Sub TrialBalanceBalances()
        Dim report As New ACCDAL.PRT140 With {.BegNo = "P9", .EndNo = "P9", .BegDate = "2028/1/1", .EndDate = "2028/12/31"}
        Dim rows As DataTable = Run(AddressOf report.CreateDataSet).Tables("TrialBal")
        ' Cash debits are 1000 + 200 from the receipts and its credits are 300 + 100 from the
        ' payments, leaving a debit balance of 800.
        Same({$"{Cash} 1200 400 800 0", "1901001 500 0 500 0", "4928001 0 1700 0 1700", "7928001 400 0 400 0"},
             Lines(rows, "ItemID", "DAmount", "CAmount", "DBal", "CBal"))
        ' The debit balances 800 + 500 + 400 equal the single credit balance of 1700.
        Assert.Equal(rows.Compute("SUM(DBal)", ""), rows.Compute("SUM(CBal)", ""))
        TwiceOnOnePooledConnection(New ACCDAL.PRT140, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub TrialBalanceCarriesTheOpeningWithoutAnEndDate()
        ' The department range P92 to P9 covers P92 and P93 but not P91. From February, cash gets
        ' 200 from the March receipt against a January opening of -100 from P92's payment, ending
        ' at 100. The expense has no movement in the period yet keeps its opening 100 as a debit
        ' balance.
        Dim report As New ACCDAL.PRT140 With {.BegNo = "P92", .EndNo = "P9", .BegDate = "2028/2/1"}
        Same({$"{Cash} 200 0 100 0", "1901001 500 0 500 0", "4928001 0 700 0 700", "7928001 0 0 100 0"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("TrialBal"), "ItemID", "DAmount", "CAmount", "DBal", "CBal"))
    End Sub

    <Fact>
    Public Sub ProfitForAPeriod()
        Dim report As New ACCDAL.PRT150 With {.BegNo = "P9", .EndNo = "P9", .BegDate = "2028/1/1", .EndDate = "2028/2/29"}
        ' Through February, income has credits of 1000 + 500 and expense has debits of 300 + 100;
        ' Bal is credit minus debit.
        Same({"4928001 0 1500 1500", "7928001 400 0 -400"}, Lines(Run(AddressOf report.CreateDataSet).Tables("Profit"), "ItemID", "DAmount", "CAmount", "Bal"))
        report = New ACCDAL.PRT150 With {.BegNo = "P91", .EndNo = "P91", .BegDate = "2028/1/1", .EndDate = "2028/2/29"}
        Same({"4928001 1000", "7928001 -300"}, Lines(Run(AddressOf report.CreateDataSet).Tables("Profit"), "ItemID", "Bal"))
        ' Starting the day after the transfer leaves the March income of 200 and no expense row.
        report = New ACCDAL.PRT150 With {.BegNo = "P9", .EndNo = "P9", .BegDate = "2028/2/6"}
        Same({"4928001 200"}, Lines(Run(AddressOf report.CreateDataSet).Tables("Profit"), "ItemID", "Bal"))
        TwiceOnOnePooledConnection(New ACCDAL.PRT150, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub ProfitForAMonthAndTheYearToIt()
        ' This report reads the posted AccBalance rows rather than vouchers. DAMT, CAMT and Bal
        ' are for the month, and the Y columns total from January to that month.
        Dim profit = Function(report As ACCDAL.PRT160) Lines(Run(AddressOf report.CreateDataSet).Tables("Profit"), "ItemID", "DAMT", "CAMT", "Bal", "YDAMT", "YCAMT", "YBal")
        ' In February, income has 500 in the month and 1000 + 500 for the year. The expense's year
        ' column shows only P91's posted 300, because P92's 100 exists as a voucher line and was
        ' never posted.
        Same({"4928001 0 500 500 0 1500 1500", "7928001 0 0 0 300 0 -300"}, profit(New ACCDAL.PRT160 With {.Year = "2028", .Mon = "2", .BegNo = "P9", .EndNo = "P9"}))
        ' Month "01" with a leading zero is accepted just like "2" without one.
        Same({"4928001 0 1000 1000 0 1000 1000", "7928001 300 0 -300 300 0 -300"}, profit(New ACCDAL.PRT160 With {.Year = "2028", .Mon = "01", .BegNo = "P9", .EndNo = "P9"}))
        ' For P92 and P93 in March, the month has P93's 200, and the year adds P92's February 500
        ' to make 700.
        Same({"4928001 0 200 200 0 700 700"}, profit(New ACCDAL.PRT160 With {.Year = "2028", .Mon = "3", .BegNo = "P92", .EndNo = "P93"}))
        TwiceOnOnePooledConnection(New ACCDAL.PRT160 With {.Year = "2028", .Mon = "3"}, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub BalanceSheetAtAMonth()
        ' The equity item ID also comes from the parameter lookup. Two posted rows are added for
        ' it, one in January and one in March.
        Dim equity As String = New ACCDAL.Utility().GetParValue("acc3353")
        Exec("INSERT INTO AccBalance(Year, Mon, ItemID, DepNo, DAMT, CAMT, Bal) VALUES ('2028', '01', @p0, 'P91', 300, 1000, -700), ('2028', '03', @p0, 'P93', 0, 200, -200)", equity)
        Dim report As New ACCDAL.PRT161 With {.Year = "2028", .Mon = "2", .BegNo = "P9", .EndNo = "P9"}
        Dim ds As DataSet = Run(AddressOf report.CreateDataSet)
        ' At February the asset's balance adds up the posted months: 2000 in January plus 500 in
        ' February. The equity table holds only the January row, because the March row falls after
        ' the month.
        Same({"1901001 2500 0 2500"}, Lines(ds.Tables("PRT161"), "ItemID", "DAMT", "CAMT", "Bal"))
        Same({$"{equity} 300 1000 -700"}, Lines(ds.Tables("PRT162"), "ItemID", "DAMT", "CAMT", "Bal"))
        report = New ACCDAL.PRT161 With {.Year = "2028", .Mon = "1", .BegNo = "P92", .EndNo = "P92"}
        ' P92 has no posted rows up to January, so the asset table is empty.
        Assert.Empty(Run(AddressOf report.CreateDataSet).Tables("PRT161").Rows)
        report.BegNo = "P91"
        ' Moving the same instance to P91 gives its January posting of 2000.
        Same({"1901001 2000"}, Lines(Run(AddressOf report.CreateDataSet).Tables("PRT161"), "ItemID", "Bal"))
        TwiceOnOnePooledConnection(report, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub BalancesPerItemOverASpan()
        Dim report As New ACCDAL.PRT170 With {.BegYear = "2028", .EndYear = "2028", .BegMon = "2", .EndMon = "3", .BegNo = "P9", .EndNo = "P9"}
        ' February to March across P9: PreBal is what was posted before February, and EndBal is
        ' PreBal plus the span's Bal. That gives asset 2000 + 500 = 2500, income 1000 + 700 =
        ' 1700, and an expense that stays at -300.
        Same({"1901001 2000 500 0 500 2500", "4928001 1000 0 700 700 1700", "7928001 -300 0 0 0 -300"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("LogBal"), "ItemID", "PreBal", "DAMT", "CAMT", "Bal", "EndBal"))
        TwiceOnOnePooledConnection(report, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub BalancesPerItemAndDepartmentOverASpan()
        Dim report As New ACCDAL.PRT180 With {.BegYear = "2028", .EndYear = "2028", .BegMon = "2", .EndMon = "3", .BegNo = "P9", .EndNo = "P9"}
        ' The same span is split by department, and each row's EndBal is its own PreBal plus Bal;
        ' for example, asset P92 is 0 + 500.
        Same({"1901001 P91 2000 0 2000", "1901001 P92 0 500 500", "4928001 P91 1000 0 1000", "4928001 P92 0 500 500", "4928001 P93 0 200 200", "7928001 P91 -300 0 -300"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("LogBal"), "ItemID", "DepNo", "PreBal", "Bal", "EndBal"))
        TwiceOnOnePooledConnection(report, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub BalancesPerItemAndMonthOverASpan()
        Dim report As New ACCDAL.PRT190 With {.BegYear = "2028", .EndYear = "2028", .BegMon = "2", .EndMon = "3", .BegNo = "P9", .EndNo = "P9"}
        ' One row per item and month with postings in the span, where EndBal runs on from the
        ' opening: income is 1000 + 500 = 1500 in February, then +200 = 1700 in March. The expense
        ' has no posting in the span and gets no row.
        Same({"1901001 2028 02 500 2500", "4928001 2028 02 500 1500", "4928001 2028 03 200 1700"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("LogBal"), "ItemID", "Year", "Mon", "Bal", "EndBal"))
        TwiceOnOnePooledConnection(report, Sub(r) r.CreateDataSet())
    End Sub

    <Fact>
    Public Sub SpanRunsFromYearAndMonthToYearAndMonth()
        ' Year and month are bounded together, so December of the earlier year to January covers
        ' the January postings even though BegMon exceeds EndMon. Nothing was posted before that,
        ' so PreBal is 0.
        Dim report As New ACCDAL.PRT170 With {.BegYear = "2027", .EndYear = "2028", .BegMon = "12", .EndMon = "1", .BegNo = "P9", .EndNo = "P9"}
        Same({"1901001 0 2000 2000", "4928001 0 1000 1000", "7928001 0 -300 -300"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("LogBal"), "ItemID", "PreBal", "Bal", "EndBal"))
        ' From April through December for P91, the January postings form the opening, and income
        ' adds the April 50 to end at 1050.
        report = New ACCDAL.PRT170 With {.BegYear = "2028", .EndYear = "2028", .BegMon = "4", .EndMon = "12", .BegNo = "P91", .EndNo = "P91"}
        Same({"1901001 2000 0 2000", "4928001 1000 50 1050", "7928001 -300 0 -300"},
             Lines(Run(AddressOf report.CreateDataSet).Tables("LogBal"), "ItemID", "PreBal", "Bal", "EndBal"))
    End Sub

    ' A purchase (property given) or delivery (property Nothing) with its lines' amounts.
    Private Shared Sub Document(ByVal id As String, ByVal day As Date, ByVal prop As String, ByVal party As String, ByVal invoice As String,
                                ByVal taxType As String, ByVal subTotal As Decimal, ByVal tax As Decimal, ByVal amount As Decimal, ByVal ParamArray lines() As Decimal)
        ' A null prop chooses the delivery tables and CustomerID; any other value chooses the
        ' purchase tables and SupplierID.
        Dim t As String = If(prop Is Nothing, "Delivery", "Purchase")
        Exec($"INSERT INTO {t}({t}ID, {t}Date, {If(prop Is Nothing, "Customer", "Supplier")}ID, InvoiceNo, TaxType, SubTotal, ValueAddTax, Amount) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             id, day, party, invoice, taxType, subTotal, tax, amount)
        ' PurchaseProperty is set in a separate update after the insert, and deliveries have no
        ' such step.
        If prop IsNot Nothing Then Exec("UPDATE Purchase SET PurchaseProperty = @p1 WHERE PurchaseID = @p0", id, prop)
        ' Each trailing amount becomes one detail row, with SEQ starting at 1. Passing none leaves
        ' the document with no detail rows.
        For i As Integer = 0 To lines.Length - 1
            Exec($"INSERT INTO {t}Detail({t}ID, SEQ, Amount) VALUES (@p0, @p1, @p2)", id, i + 1, lines(i))
        Next
    End Sub

    Private Shared Function Check(ByVal table As String) As String()
        ' The window runs from January through June, so documents dated in July are not checked.
        Dim report As New ACCDAL.TLReport With {.CheckTable = table, .BegDate = "2028/1/1", .EndDate = "2028/6/30"}
        ' Rows whose line doesn't start with T are dropped, so other data in the same window
        ' cannot change the result.
        Return Lines(report.CreateDataset().Tables("TL200"), "ID", "ErrorReason", "TableName").Where(Function(s) s.StartsWith("T")).ToArray
    End Function

    <Fact>
    Public Sub PurchaseCheckReportsBrokenDocuments()
        Exec("INSERT INTO Supplier(SupplierID, SupplierName) VALUES ('TP9S', '甲廠商')")
        Document("TP901", #1/5/2028#, "1", "TP9S", "AB00000001", "1", 1000, 50, 1050, 600, 400)
        ' TP902 has no supplier and an empty invoice number, and both problems are joined into one
        ' ErrorReason. TP901, whose two lines sum to its subtotal, is not reported.
        Document("TP902", #1/6/2028#, "1", Nothing, "", "1", 1000, 50, 1050, 1000)
        Same({"TP902 廠商代號未輸入。發票號碼未輸入。 進貨"}, Check("進貨單"))
    End Sub

    <Fact>
    Public Sub PurchaseCheckRules()
        Exec("INSERT INTO Supplier(SupplierID, SupplierName) VALUES ('TP9S', '甲廠商')")
        ' Each of the first five documents breaks one rule. TP903's tax of 40 is not 5% of 1000,
        ' TP904's total of 1000 is not 1000 + 50, and TP905's lines sum to 900 rather than 1000.
        ' TP906 has no amounts, and TP907 names supplier TP9X, which does not exist.
        Document("TP903", #2/1/2028#, "1", "TP9S", "AB00000003", "1", 1000, 40, 1040, 1000)
        Document("TP904", #2/2/2028#, "1", "TP9S", "AB00000004", "1", 1000, 50, 1000, 1000)
        Document("TP905", #2/3/2028#, "1", "TP9S", "AB00000005", "1", 1000, 50, 1050, 900)
        Document("TP906", #2/4/2028#, "1", "TP9S", "AB00000006", "1", 0, 0, 0)
        Document("TP907", #2/5/2028#, "1", "TP9X", Nothing, "1", 0, 0, 0)
        ' TP908 with PurchaseProperty 2 is expected to be absent even though it lacks a supplier
        ' and an invoice. So are TP909, with tax type 2, zero tax and a matching total, and TP910,
        ' which is dated outside the window.
        Document("TP908", #2/6/2028#, "2", Nothing, Nothing, "1", 0, 0, 0)
        Document("TP909", #2/7/2028#, "1", "TP9S", "AB00000009", "2", 1000, 0, 1000, 1000)
        Document("TP910", #7/1/2028#, "1", Nothing, Nothing, "1", 0, 0, 0)
        Same({"TP903 稅額 <> 5%  。 進貨", "TP904 總計<>金額 + 稅額。 進貨", "TP905 單頭總銷售額<>單據明細金額加總。 進貨",
              "TP906 無進貨金額。 進貨", "TP907 廠商代號不存在。 進貨"}, Check("進貨單"))
    End Sub

    <Fact>
    Public Sub DeliveryCheckReportsBrokenDocuments()
        Exec("INSERT INTO Customer(CustomerID, CustomerName) VALUES ('TD9C', '甲客戶')")
        Document("TD901", #1/5/2028#, Nothing, "TD9C", "CD00000001", "1", 2000, 100, 2100, 1500, 500)
        ' A blank customer ID is reported as missing, just as a null supplier was for purchases.
        Document("TD902", #1/6/2028#, Nothing, "", Nothing, "1", 2000, 100, 2100, 2000)
        Same({"TD902 客戶代號未輸入。發票號碼未輸入。 銷貨"}, Check("銷貨單"))
        ' Checks under the other two table names are expected to find no rows whose ID starts with
        ' T.
        Assert.Empty(Check("付款沖帳單"))
        Assert.Empty(Check("收款沖帳單"))
    End Sub

    <Fact>
    Public Sub DeliveryCheckRules()
        Exec("INSERT INTO Customer(CustomerID, CustomerName) VALUES ('TD9C', '甲客戶')")
        ' Delivery rules mirror the purchase ones, with 2000 as the subtotal. A tax of 90 is not
        ' 5%, a total of 2000 is not 2000 + 100, and lines summing to 1999 do not match; TD906 has
        ' no amounts, and TD907 names a missing customer.
        Document("TD903", #3/1/2028#, Nothing, "TD9C", "CD00000003", "1", 2000, 90, 2090, 2000)
        Document("TD904", #3/2/2028#, Nothing, "TD9C", "CD00000004", "1", 2000, 100, 2000, 2000)
        Document("TD905", #3/3/2028#, Nothing, "TD9C", "CD00000005", "1", 2000, 100, 2100, 1999)
        Document("TD906", #3/4/2028#, Nothing, "TD9C", "CD00000006", "1", 0, 0, 0)
        Document("TD907", #3/5/2028#, Nothing, "TD9X", Nothing, "1", 0, 0, 0)
        ' TD909, with tax type 3 and zero tax, and TD910, dated in July, are expected not to be
        ' reported.
        Document("TD909", #3/7/2028#, Nothing, "TD9C", "CD00000009", "3", 2000, 0, 2000, 2000)
        Document("TD910", #7/1/2028#, Nothing, Nothing, Nothing, "1", 0, 0, 0)
        Same({"TD903 稅額 <> 5%  。 銷貨", "TD904 總計<>金額 + 稅額。 銷貨", "TD905 單頭總銷售額<>單據明細金額加總。 銷貨",
              "TD906 無銷貨金額。 銷貨", "TD907 客戶代號不存在。 銷貨"}, Check("銷貨單"))
    End Sub

End Class
