' Master data through the SQL Server stand-in: account classes (BAS100), account items with their
' department balances (BAS120) and record groups with their lines (BAS130).
' This file's rows: fourth-level classes and items "8…" under the shipped class 811, classes 89 and
' 891, departments "A5x", record groups "R5…".
Public Class AccountTests

    Private Shared Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Exec("INSERT INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(v, i) "@p" & i)) & ")", values)
    End Sub

    ' Clears this file's rows, then makes classes 8111 and 8112 and departments A51-A53.
    Private Shared Sub Fresh()
        ' Each entry is "table column prefix". Children come before their parents (record lines
        ' before records, item lines before items, items before classes). That order matters
        ' because AccItemDetail's foreign key refuses to delete an item that still has lines, as
        ' ItemMasterSavesAndRefusals shows.
        For Each t As String In {"AccRecordDetail RecordID R5", "AccRecord RecordID R5", "AccItemDetail ItemID 8",
                                 "AccItem ItemID 8", "AccFourthClass FourthClassID 8", "AccThirdClass ThirdClassID 89",
                                 "AccSecondClass SecondClassID 89", "Department DepNo A5"}
            ' The split gives table, column and prefix, and the prefix plus "%" is the LIKE
            ' argument. For example, "AccItem ItemID 8" deletes every item whose ID begins with 8.
            Dim p() As String = t.Split(" "c)
            Exec("DELETE FROM " & p(0) & " WHERE " & p(1) & " LIKE @p0", p(2) & "%")
        Next
        ' The last value is the parent third class, so the shipped class 811 must already exist.
        Insert("AccFourthClass", "8111", "存款利息", "Deposit interest", "811")
        Insert("AccFourthClass", "8112", "放款利息", "Loan interest", "811")
        For Each d As String In {"A51 甲部", "A52 乙部", "A53 丙部"}
            ' Split returns a String array, which binds straight to the ParamArray. So "A51 甲部"
            ' inserts the two values DepNo A51 and DepName 甲部.
            Insert("Department", d.Split(" "c))
        Next
    End Sub

    ''' <summary>
    ''' depAmounts must come in department/debit pairs, and the loop steps by 2 through them. For
    ''' example, AddItem("8111001", "8111", "A51", 10, "A52", 20) adds two AccItemDetail rows with
    ''' credit 0. The item's Chinese name is "科目" plus its ID, which later assertions look for, as
    ''' in "科目8111001".
    ''' </summary>
    Private Shared Sub AddItem(ByVal id As String, ByVal classId As String, ByVal ParamArray depAmounts() As Object)
        Insert("AccItem", id, "科目" & id, "Item " & id, Nothing, 0, classId, 0, 0)
        For i As Integer = 0 To depAmounts.Length - 1 Step 2
            Insert("AccItemDetail", id, depAmounts(i), depAmounts(i + 1), 0, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Each row becomes its chosen columns, trimmed and joined by "/", so assertions compare plain
    ''' strings. For example, DepNo A51, DepName 甲部 and DBalance 100 give "A51/甲部/100.00". Trim lets
    ''' padded values match the short literals.
    ''' </summary>
    Private Shared Function Ids(ByVal rows As IEnumerable(Of DataRow), ByVal ParamArray columns() As String) As String()
        Return rows.Select(Function(r) String.Join("/", columns.Select(Function(c) CStr(r(c)).Trim))).ToArray
    End Function

    ''' <summary>
    ''' Keeps only rows whose column starts with the prefix, so assertions ignore shipped rows and
    ''' rows other tests leave in the shared tables.
    ''' </summary>
    Private Shared Function Mine(ByVal table As DataTable, ByVal column As String, ByVal prefix As String) As String()
        Return Ids(table.Rows.Cast(Of DataRow).Where(Function(r) CStr(r(column)).StartsWith(prefix)), column)
    End Function

    <Fact>
    Public Sub AccountClassesAreLoadedAddedChangedAndDeleted()
        Fresh()
        ' Fresh removed 89 and 891, so this test's second class 89 (under first class 8) and third
        ' class 891 start new.
        Insert("AccSecondClass", "89", "其他", "Other", "8")
        Insert("AccThirdClass", "891", "其他", "Other", "89")
        Dim classes As New ACCDAL.BAS100
        Dim ds As DataSet = classes.CreateDataSet()
        ' The first-level classes are exactly 1 to 8, in order.
        Assert.Equal({"1", "2", "3", "4", "5", "6", "7", "8"}, Ids(ds.Tables("AccFirstClass").Select(), "FirstClassID"))
        Dim second As DataRow = ds.Tables("AccSecondClass").Select("SecondClassID = '89'")(0)
        ' Single also asserts that 891 is the only third class under 89.
        Dim third As DataRow = second.GetChildRows("SecondThirdClass").Single
        Assert.Equal({"891"}, Ids({third}, "ThirdClassID"))
        ' These are the two fourth classes Fresh made under the shipped third class 811, read
        ' through the ThirdFourthClass relation.
        Assert.Equal({"8111/存款利息", "8112/放款利息"}, Ids(ds.Tables("AccThirdClass").Select("ThirdClassID = '811'")(0).GetChildRows("ThirdFourthClass"), "FourthClassID", "FourthClassChineseName"))

        ' A new class on the shipped chart takes an item of its own.
        ds.Tables("AccFourthClass").Rows.Add("8113", "票券利息", "Bills", "811")
        ' The edits to the second and third class go out in the same UpdateData call as the added
        ' fourth class 8113.
        second("SecondClassChineseName") = "營業外收入"
        third("ThirdClassEnglishName") = "Interest income"
        ' GetMessage(True) is the assertion message, so a failed save shows its reason.
        Assert.True(classes.UpdateData(ds), classes.GetMessage(True))
        Assert.False(classes.CheckDuplicate("8113"))
        Assert.Equal("營業外收入", Scalar("SELECT SecondClassChineseName FROM AccSecondClass WHERE SecondClassID = @p0", "89"))
        Assert.Equal("Interest income", Scalar("SELECT ThirdClassEnglishName FROM AccThirdClass WHERE ThirdClassID = @p0", "891"))
        Dim items As New ACCDAL.BAS120
        Dim itemSet As DataSet = items.CreateDataSet()
        itemSet.Tables("AccItem").Rows.Add("8113001", "票券利息收入", "Bills interest", Nothing, False, "8113", 0, 0)
        Assert.True(items.UpdateData(itemSet), items.GetMessage(True))
        ' The join proves the new item is linked to the new class and its name.
        Assert.Equal("票券利息", Scalar("SELECT f.FourthClassChineseName FROM AccItem i JOIN AccFourthClass f ON f.FourthClassID = i.FourthClassID WHERE i.ItemID = @p0", "8113001"))

        Dim added As DataRow = ds.Tables("AccFourthClass").Select("FourthClassID = '8113'")(0)
        added("FourthClassChineseName") = "票據利息"
        Assert.True(classes.UpdateData(ds), classes.GetMessage(True))
        Assert.Equal("票據利息", Scalar("SELECT FourthClassChineseName FROM AccFourthClass WHERE FourthClassID = @p0", "8113"))

        ' A class that still has an item is kept; once the item is gone it can go.
        added.Delete()
        ' The delete is refused while item 8113001 still refers to 8113. The message names
        ' AccItem, and the class stays.
        Assert.False(classes.UpdateData(ds))
        Assert.Contains("AccItem", classes.GetMessage(True))
        Assert.False(classes.CheckDuplicate("8113"))
        itemSet.Tables("AccItem").Select("ItemID = '8113001'")(0).Delete()
        Assert.True(items.UpdateData(itemSet), items.GetMessage(True))
        Assert.True(classes.UpdateData(ds), classes.GetMessage(True))
        Assert.True(classes.CheckDuplicate("8113"))
        ' Class 8111 is untouched by the whole sequence.
        Assert.False(classes.CheckDuplicate("8111"))
    End Sub

    <Fact>
    Public Sub AccountClassKeysAreRefused()
        Fresh()
        Dim classes As New ACCDAL.BAS100
        Dim ds As DataSet = classes.CreateDataSet()
        ' 8111 already exists, so the insert is refused. The message names the key, and the stored
        ' name stays 存款利息.
        ds.Tables("AccFourthClass").Rows.Add("8111", "重複", "Twice", "811")
        Assert.False(classes.UpdateData(ds))
        Assert.Contains("8111", classes.GetMessage(True))
        Assert.Equal("存款利息", Scalar("SELECT FourthClassChineseName FROM AccFourthClass WHERE FourthClassID = @p0", "8111"))

        ' The update finds the row by its current ID, so a changed ID matches no row and is refused.
        ds = classes.CreateDataSet()
        ' A key column is changed in place. The test expects nothing stored under 8119 and row
        ' 8112 kept.
        ds.Tables("AccFourthClass").Select("FourthClassID = '8112'")(0)("FourthClassID") = "8119"
        Assert.False(classes.UpdateData(ds))
        Assert.NotEmpty(classes.GetMessage(True))
        Assert.True(classes.CheckDuplicate("8119"))
        Assert.False(classes.CheckDuplicate("8112"))

        ' A class that never ran CreateDataSet makes its commands itself before saving.
        ds = New ACCDAL.BAS100().CreateDataSet()
        ds.Tables("AccFourthClass").Select("FourthClassID = '8112'")(0)("FourthClassEnglishName") = "Loans"
        Dim other As New ACCDAL.BAS100
        Assert.True(other.UpdateData(ds), other.GetMessage(True))
        Assert.Equal("Loans", Scalar("SELECT FourthClassEnglishName FROM AccFourthClass WHERE FourthClassID = @p0", "8112"))
    End Sub

    <Fact>
    Public Sub AccountItemsAreLoadedAddedChangedAndDeleted()
        Fresh()
        Dim items As New ACCDAL.BAS120
        Dim ds As DataSet = items.CreateDataSet()
        ' The AccItem columns here are ID, Chinese name, English name, Notes, AccTorF, fourth
        ' class, DBalance and CBalance, as the later reads of these columns show.
        ds.Tables("AccItem").Rows.Add("8111001", "定存利息", "Time deposit", "n", True, "8111", 300, 0)
        ds.Tables("AccItemDetail").Rows.Add("8111001", "A51", 100, 0, "甲")
        ds.Tables("AccItemDetail").Rows.Add("8111001", "A52", 200, 0, "乙")
        Assert.True(items.UpdateData(ds), items.GetMessage(True))

        ' After reload, FourthClassChineseName and DepName come from the class and Department
        ' tables, not from the item or its lines.
        ds = items.CreateDataSet()
        Dim item As DataRow = ds.Tables("AccItem").Select("ItemID = '8111001'")(0)
        Assert.Equal({"定存利息/存款利息/True/300.00"}, Ids({item}, "ItemChineseName", "FourthClassChineseName", "AccTorF", "DBalance"))
        Dim lines() As DataRow = item.GetChildRows("MasterDetail")
        Assert.Equal({"A51/甲部/100.00", "A52/乙部/200.00"}, Ids(lines, "DepNo", "DepName", "DBalance"))

        ' One save mixes four changes: an item update, a line update, a line delete and a line
        ' insert.
        item("ItemChineseName") = "定期存款利息"
        item("CBalance") = 50
        lines(0)("DBalance") = 150
        lines(1).Delete()
        ds.Tables("AccItemDetail").Rows.Add("8111001", "A53", 0, 50, "丙")
        Assert.True(items.UpdateData(ds), items.GetMessage(True))
        ' CBalance is now 50 while DBalance keeps its stored 300.
        Assert.Equal({"定期存款利息/300.00/50.00"}, Ids(Table("SELECT * FROM AccItem WHERE ItemID = @p0", "8111001").Select(), "ItemChineseName", "DBalance", "CBalance"))
        Assert.Equal({"A51/150.00/0.00", "A53/0.00/50.00"},
                     Ids(Table("SELECT * FROM AccItemDetail WHERE ItemID = @p0 ORDER BY DepNo", "8111001").Select(), "DepNo", "DBalance", "CBalance"))

        item.Delete()
        Assert.True(items.UpdateData(ds), items.GetMessage(True))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccItemDetail WHERE ItemID = @p0", "8111001")))
        Assert.True(items.CheckDuplicate("8111001"))
    End Sub

    <Fact>
    Public Sub ItemIdsDuplicatesAndTree()
        Fresh()
        AddItem("8111001", "8111")
        AddItem("8111002", "8111")
        AddItem("8112001", "8112")
        Dim items As New ACCDAL.BAS120
        ' The next ID is the class plus a three-digit sequence after the highest item: 8111002
        ' gives 8111003.
        Assert.Equal("8111003", items.AddItemID("8111"))
        ' The spaces are dropped, and 811 acts as a prefix across its fourth classes. The highest
        ' item starting with 811 is 8112001, so the result is 8112002.
        Assert.Equal("8112002", items.AddItemID(" 811 "))
        ' With no item under 8113, the result is 81130001, with a four-digit sequence instead of
        ' three.
        Assert.Equal("81130001", items.AddItemID("8113"))
        Dim maxId As String = CStr(Scalar("SELECT MAX(ItemID) FROM AccItem"))
        ' With an empty prefix, the test asks only that the ID sort after MAX(ItemID) and be free.
        Dim nextId As String = items.AddItemID("")
        Assert.True(String.CompareOrdinal(nextId, maxId) > 0, nextId & " after " & maxId)
        Assert.True(items.CheckDuplicate(nextId))
        Assert.False(items.CheckDuplicate("8112001"))

        Dim tree As DataSet = items.GetTreeData()
        ' Fresh removed class 89, so Single asserts that first class 8 has one second class and
        ' that this has one third class.
        Dim third As DataRow = tree.Tables("AccFirstClass").Select("FirstClassID = '8'")(0).GetChildRows("FirstSecondClass").Single.GetChildRows("SecondThirdClass").Single
        Dim fourth() As DataRow = third.GetChildRows("ThirdFourthClass")
        ' The fourth classes come in ID order, and each lists its own items through the FourthItem
        ' relation.
        Assert.Equal({"8111", "8112"}, Ids(fourth, "FourthClassID"))
        Assert.Equal({"8111001", "8111002"}, Ids(fourth(0).GetChildRows("FourthItem"), "ItemID"))
        Assert.Equal({"8112001"}, Ids(fourth(1).GetChildRows("FourthItem"), "ItemID"))
        ' The shipped cash and equity items stand in classes of their own IDs.
        Assert.Equal({"1111/111/1111", "3351/335/3351", "3352/335/3352", "3353/335/3353"},
                     tree.Tables("AccFourthClass").Select("FourthClassID IN ('1111', '3351', '3352', '3353')", "FourthClassID").Select(
                         Function(f) String.Join("/", f("FourthClassID"), f("ThirdClassID"), f.GetChildRows("FourthItem").Single()("ItemID"))).ToArray)
    End Sub

    <Fact>
    Public Sub ItemReportsFollowRangesAndOrders()
        Fresh()
        ' 8111001 has balances 10, 20 and 30 in A51, A52 and A53.
        AddItem("8111001", "8111", "A51", 10, "A52", 20, "A53", 30)
        AddItem("8111002", "8111", "A51", 40)
        ' 81110025 sorts between 8111002 and 8112001, so it tests whether the item range takes in
        ' IDs that begin with its end.
        AddItem("81110025", "8111")
        AddItem("8112001", "8112", "A51", 50)

        Dim report As New ACCDAL.BAS120 With {.BegID = "8111001", .EndID = "8111002"}
        Dim rows As DataTable = report.CreateDataSet_RPT("BAS120").Tables("AccItem")
        ' 8111001 to 8111002 also takes in 81110025 but not 8112001.
        Assert.Equal({"8111001/存款利息", "8111002/存款利息", "81110025/存款利息"}, Ids(rows.Select(), "ItemID", "FourthClassChineseName"))
        ' With no range set, the report holds all four of this file's items.
        Assert.Equal({"8111001", "8111002", "81110025", "8112001"}, Mine(New ACCDAL.BAS120().CreateDataSet_RPT("BAS120").Tables(0), "ItemID", "8"))

        ' The item range takes in IDs that begin with its end; the department range stops at its end.
        report = New ACCDAL.BAS120 With {.BegID = "8111", .EndID = "8111", .BegNo = "A51", .EndNo = "A52"}
        ' BAS121 lists lines in item then department order, with department and item names joined.
        ' A53 (balance 30) falls outside A51 to A52.
        rows = report.CreateDataSet_RPT("BAS121").Tables("AccItemDetail")
        Assert.Equal({"8111001/A51/甲部/10.00", "8111001/A52/乙部/20.00", "8111002/A51/甲部/40.00"}, Ids(rows.Select(), "ItemID", "DepNo", "DepName", "DBalance"))
        ' Each line also carries its item's Chinese name.
        Assert.Equal("科目8111001", rows.Rows(0)("ItemChineseName"))
        rows = report.CreateDataSet_RPT("BAS122").Tables("AccItemDetail")
        ' BAS122 uses the same filter but orders by department, then item.
        Assert.Equal({"8111001/A51", "8111002/A51", "8111001/A52"}, Ids(rows.Select(), "ItemID", "DepNo"))
        ' With no EndNo, the department range runs from A52 upward. Item range 8 to 8 covers every
        ' item starting with 8, but only 8111001 has lines in A52 or A53.
        report = New ACCDAL.BAS120 With {.BegID = "8", .EndID = "8", .BegNo = "A52"}
        Assert.Equal({"A52/8111001", "A53/8111001"}, Ids(report.CreateDataSet_RPT("BAS122").Tables(0).Select(), "DepNo", "ItemID"))
    End Sub

    <Fact>
    Public Sub ItemMasterSavesAndRefusals()
        Fresh()
        AddItem("8111001", "8111", "A51", 10)
        Dim items As New ACCDAL.BAS120
        Dim ds As DataSet = items.CreateDataSet()
        Dim item As DataRow = ds.Tables("AccItem").Select("ItemID = '8111001'")(0)
        item("Notes") = "備註"
        item.GetChildRows("MasterDetail")(0)("DBalance") = 99
        ds.Tables("AccItem").Rows.Add("8111002", "新科目", "New", Nothing, False, "8111", 0, 0)
        Assert.True(items.UpdateMaster(ds), items.GetMessage(True))
        Assert.Equal("備註", Scalar("SELECT Notes FROM AccItem WHERE ItemID = @p0", "8111001"))
        Assert.False(items.CheckDuplicate("8111002"))
        Assert.Equal(10D, CDec(Scalar("SELECT DBalance FROM AccItemDetail WHERE ItemID = @p0", "8111001")))
        Assert.False(items.UpdateMaster(ds))

        ' Another user adds the same ID after the load: the database refuses it.
        ds = items.CreateDataSet()
        ' This row is inserted straight into the table after the load, so ds does not contain it.
        AddItem("8111003", "8111")
        ds.Tables("AccItem").Rows.Add("8111003", "重複", "Twice", Nothing, False, "8111", 0, 0)
        Assert.False(items.UpdateData(ds))
        Assert.Contains("8111003", items.GetMessage(True))
        Assert.Equal("科目8111003", Scalar("SELECT ItemChineseName FROM AccItem WHERE ItemID = @p0", "8111003"))

        ' A department row added after the load keeps the item: the foreign key refuses its delete.
        ds = items.CreateDataSet()
        ' The A52 line is added behind the DataSet's back, so ds only knows A51.
        Insert("AccItemDetail", "8111001", "A52", 5, 0, Nothing)
        ds.Tables("AccItem").Select("ItemID = '8111001'")(0).Delete()
        Assert.False(items.UpdateData(ds))
        Assert.Contains("AccItemDetail", items.GetMessage(True))
        Assert.False(items.CheckDuplicate("8111001"))
        ' Only A52 is left afterwards. The A51 line known to the DataSet is removed even though
        ' the item's delete is refused.
        Assert.Equal({"A52"}, Ids(Table("SELECT DepNo FROM AccItemDetail WHERE ItemID = @p0", "8111001").Select(), "DepNo"))
    End Sub

    <Fact>
    Public Sub RecordGroupsAreFilteredAddedChangedAndDeleted()
        Fresh()
        AddItem("8111001", "8111")
        Dim groups As New ACCDAL.BAS130
        Dim ds As DataSet = groups.CreateDataSet()
        ' The AccRecord columns are RecordID, RecordName and VoucherType.
        ds.Tables("AccRecord").Rows.Add("R501", "收存款利息", "1")
        ds.Tables("AccRecord").Rows.Add("R502", "付放款利息", "2")
        ' The line columns are RecordID, SEQ, ItemID, DepNo, a side mark, DAmount and CAmount.
        ds.Tables("AccRecordDetail").Rows.Add("R501", 1, "8111001", "A51", "借", 100, 0)
        ds.Tables("AccRecordDetail").Rows.Add("R501", 2, "8111001", "A52", "貸", 0, 100)
        Assert.True(groups.UpdateData(ds), groups.GetMessage(True))

        ' Like the item ranges, BegID and EndID of R5 take in every ID starting with R5.
        Assert.Equal({"R501", "R502"}, Ids(New ACCDAL.BAS130 With {.BegID = "R5", .EndID = "R5"}.CreateDataSet().Tables("AccRecord").Select(), "RecordID"))
        ' Name1 picks R502 by part of its RecordName. R502 has no lines, so its detail table is
        ' empty.
        ds = New ACCDAL.BAS130 With {.Name1 = "付放款"}.CreateDataSet()
        Assert.Equal({"R502"}, Mine(ds.Tables("AccRecord"), "RecordID", "R5"))
        Assert.Empty(Mine(ds.Tables("AccRecordDetail"), "RecordID", "R5"))

        groups = New ACCDAL.BAS130 With {.BegID = "R501", .EndID = "R501"}
        ds = groups.CreateDataSet()
        Dim group As DataRow = ds.Tables("AccRecord").Rows.Cast(Of DataRow).Single
        Dim lines() As DataRow = group.GetChildRows("MasterDetail")
        ' Each line carries the department and item names joined from their tables.
        Assert.Equal({"1/甲部/科目8111001/100.00", "2/乙部/科目8111001/0.00"}, Ids(lines, "SEQ", "DepName", "ItemChineseName", "DAmount"))

        group("RecordName") = "收利息"
        lines(0)("DAmount") = 80
        lines(1).Delete()
        ds.Tables("AccRecordDetail").Rows.Add("R501", 3, "8111001", "A53", "貸", 0, 80)
        Assert.True(groups.UpdateData(ds), groups.GetMessage(True))
        Assert.Equal("收利息", Scalar("SELECT RecordName FROM AccRecord WHERE RecordID = @p0", "R501"))
        Assert.Equal({"1/A51/80.00/0.00", "3/A53/0.00/80.00"},
                     Ids(Table("SELECT * FROM AccRecordDetail WHERE RecordID = @p0 ORDER BY SEQ", "R501").Select(), "SEQ", "DepNo", "DAmount", "CAmount"))

        group.Delete()
        Assert.True(groups.UpdateData(ds), groups.GetMessage(True))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccRecordDetail WHERE RecordID = @p0", "R501")))
        Assert.True(groups.CheckDuplicate("R501"))
    End Sub

    <Fact>
    Public Sub RecordGroupIdsMasterSavesAndRefusals()
        Fresh()
        Insert("AccRecord", "R501", "甲", "1")
        Dim groups As New ACCDAL.BAS130 With {.BegID = "R5", .EndID = "R5"}
        Dim maxId As String = CStr(Scalar("SELECT MAX(RecordID) FROM AccRecord"))
        ' AddID("") returns an ID after the highest RecordID in the whole table, not just inside
        ' the R5 range. The test expects the same value for "R9".
        Dim nextId As String = groups.AddID("")
        Assert.True(String.CompareOrdinal(nextId, maxId) > 0, nextId & " after " & maxId)
        Assert.Equal(nextId, groups.AddID("R9"))
        Assert.True(groups.CheckDuplicate(nextId))
        Assert.False(groups.CheckDuplicate("R501"))

        Dim ds As DataSet = groups.CreateDataSet()
        ds.Tables("AccRecord").Rows(0)("VoucherType") = "3"
        ds.Tables("AccRecord").Rows.Add("R502", "乙", "2")
        ds.Tables("AccRecordDetail").Rows.Add("R502", 1, "8111001", "A51", Nothing, 1, 0)
        Assert.True(groups.UpdateMaster(ds), groups.GetMessage(True))
        Assert.Equal("3", Scalar("SELECT VoucherType FROM AccRecord WHERE RecordID = @p0", "R501"))
        Assert.False(groups.CheckDuplicate("R502"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM AccRecordDetail WHERE RecordID = @p0", "R502")))
        ' As with items, UpdateMaster on the same DataSet a second time is refused.
        Assert.False(groups.UpdateMaster(ds))

        ' Two lines under one number: the second is refused.
        ds = groups.CreateDataSet()
        ds.Tables("AccRecordDetail").Rows.Add("R501", 1, "8111001", "A51", Nothing, 1, 0)
        ' The second line reuses SEQ 1 under R501. The save fails and names R501, while the first
        ' line (A51) stays stored.
        ds.Tables("AccRecordDetail").Rows.Add("R501", 1, "8111001", "A52", Nothing, 0, 1)
        Assert.False(groups.UpdateData(ds))
        Assert.Contains("R501", groups.GetMessage(True))
        Assert.Equal({"A51"}, Ids(Table("SELECT DepNo FROM AccRecordDetail WHERE RecordID = @p0", "R501").Select(), "DepNo"))
    End Sub

End Class
