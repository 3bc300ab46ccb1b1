' Connection, log in, users, rights, system parameters, next numbers,
' procedure runners, departments and users, and the SQL Server stand-in's own duties.
Public Class CoreDbTests

    ''' <summary>
    ''' The user is created through SY110 itself, with the save asserted, and the instance is
    ''' returned so callers can use it again.
    ''' </summary>
    Private Shared Function AddUser(ByVal id As String, ByVal name As String, ByVal password As String) As ACCDAL.SY110
        Dim users As New ACCDAL.SY110
        Dim ds As DataSet = users.CreateDataSet()
        ds.Tables("Users").Rows.Add(id, name, password)
        Assert.True(users.UpdateData(ds), users.GetMessage(True))
        Return users
    End Function

    Private Const RunAt As String = "WIN"

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test and clears the
    ''' users, departments and parameters these tests add.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM Users WHERE UserID IN ('L01', 'R01', 'P01', 'U101', 'U111')")
        Exec("DELETE FROM Department WHERE DepNo LIKE 'D0%' OR DepNo IN ('D12', 'M108', 'M109', 'ZZ9', 'X01')")
        Exec("DELETE FROM SetParameter WHERE ParName IN ('testPar', 'testRunner')")
    End Sub

    <Fact>
    Public Sub ConnectionStringPointsAtTheLocalServer()
        Dim data As New ACCDAL.DataObject
        Assert.Equal("localhost", data.ServerName())
        Assert.StartsWith("Server=(local);", data.ConnectionString)
        Assert.Contains("Database=ACC", data.ConnectionString)
        Assert.Equal("(local)", data.ServerName())
        ' Opening a real connection proves the built string reaches the database.
        Using connection As New SqlConnection(data.ConnectionString)
            connection.Open()
        End Using
    End Sub

    <Fact>
    Public Sub LoginChecksUserAndPassword()
        AddUser("L01", "Login", "pw1")
        Dim auth As New ACCDAL.UserAuth
        Assert.True(auth.LoginValidated("L01", "pw1"))
        ' A wrong password and an unknown user both fail.
        Assert.False(auth.LoginValidated("L01", "pw2"))
        Assert.False(auth.LoginValidated("L99", "pw1"))
        Assert.Equal("Login", New ACCDAL.SecUser().GetUserName("L01"))
        ' An unknown user ID comes back in parentheses instead of as a name.
        Assert.Equal("(L99)", New ACCDAL.SecUser().GetUserName("L99"))
    End Sub

    <Fact>
    Public Sub RightsFollowUserAuthority()
        AddUser("R01", "Rights", "pw")
        ' R01 may run BAS110 (Running 1) but not BAS120 (Running 0), and has no row at all for
        ' BAS130.
        Exec("INSERT INTO UserAuthority(UserID, ProgramID, Running) VALUES (@p0, @p1, 1)", "R01", "BAS110")
        Exec("INSERT INTO UserAuthority(UserID, ProgramID, Running) VALUES (@p0, @p1, 0)", "R01", "BAS120")
        Dim util As New ACCDAL.Utility
        Assert.True(util.CheckAuthority("R01", "BAS110"))
        Assert.False(util.CheckAuthority("R01", "BAS130"))
        Dim menu As DataTable = New ACCDAL.GetMenu().CreateDataSet("R01", RunAt)
        ' The menu lists only BAS110, so a row with Running 0 is left out just like a missing row.
        Assert.Equal(New String() {"BAS110"}, menu.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProgramID")).Trim).ToArray)
    End Sub

    <Fact>
    Public Sub ParametersAreReadAddedAndChanged()
        Dim util As New ACCDAL.Utility
        ' An unknown name gives an empty string, not Nothing.
        Assert.Equal("", util.GetParValue("testNoSuchName"))
        Assert.Equal(1, util.CreateUpdateParValue("testPar", "one"))
        Assert.Equal("one", util.GetParValue("testPar"))
        ' Both the insert and the update report one row, so CreateUpdateParValue adds the name or
        ' changes it.
        Assert.Equal(1, util.CreateUpdateParValue("testPar", "two"))
        Assert.Equal("two", util.GetParValue("testPar"))
        ' A name longer than the column is refused, and the refusal reaches the caller.
        Assert.Throws(Of SqlException)(Function() util.CreateUpdateParValue("testParNameTooLongToKeep", "x"))
    End Sub

    <Fact>
    Public Sub NextNumbersAndDuplicates()
        Exec("INSERT INTO Department(DepNo, DepName) VALUES (@p0, 'n1'), (@p1, 'n2')", "M108", "M109")
        Exec("CREATE TABLE IF NOT EXISTS TestEmpty (ID varchar(10))")
        Dim util As New ACCDAL.Utility
        ' GetMaxNo pads prefix plus the next number to the given width. M109 is the highest DepNo
        ' under M1, so width 4 gives M110.
        Assert.Equal("M110", util.GetMaxNo("M1", "Department", "DepNo", 4))
        ' With no DepNo under MZ, the number starts at 1, padded to width 5: MZ001.
        Assert.Equal("MZ001", util.GetMaxNo("MZ", "Department", "DepNo", 5))
        ' An empty table with an empty prefix gives 001.
        Assert.Equal("001", util.GetMaxNo("", "TestEmpty", "ID", 3))
        ' RunCheckDuplicate, like CheckDuplicate, returns False when the key exists.
        Assert.False(util.RunCheckDuplicate("Department", "M108"))
        Assert.True(util.RunCheckDuplicate("Department", "M107"))
    End Sub

    <Fact>
    Public Sub ProcedureRunnersCallProcedures()
        Dim runner As New ACCDAL.DataPublic
        Dim cmd As New SqlCommand("sp_ParamUpdate")
        cmd.Parameters.AddWithValue("@ParName", "testRunner")
        cmd.Parameters.AddWithValue("@ParValue", "v1")
        Assert.Equal(1, runner.RunSPExcute(runner.ConnectionString, cmd))
        cmd = New SqlCommand("sp_GetParValue") With {.CommandType = CommandType.StoredProcedure}
        cmd.Parameters.AddWithValue("@ParName", "testRunner")
        Assert.Equal("v1", runner.RunSPDataSet(runner.ConnectionString, cmd).Tables(0).Rows(0)("ParValue"))
        AddUser("P01", "Runner", "pw")
        cmd = New SqlCommand("sp_INVCheckUserID")
        cmd.Parameters.AddWithValue("@UserID", "P01")
        ' The procedure returns 1 for the user AddUser just stored.
        Assert.Equal(1, CInt(runner.RunSPScalar(runner.ConnectionString, cmd)))
        ' A failing procedure reaches the caller, and its connection is closed.
        TwiceOnOnePooledConnection(runner, Sub(r)
                                               Assert.Throws(Of SqlException)(Function() r.RunSPExcute(r.ConnectionString, New SqlCommand("sp_NoSuchProcedure")))
                                               Assert.Throws(Of SqlException)(Function() r.RunSPScalar(r.ConnectionString, New SqlCommand("sp_NoSuchProcedure")))
                                               Assert.Throws(Of SqlException)(Function() r.RunSPDataSet(r.ConnectionString, New SqlCommand("sp_NoSuchProcedure") With {.CommandType = CommandType.StoredProcedure}))
                                           End Sub)
        Exec("CREATE OR REPLACE PROCEDURE test_MinMax(MinMax varchar(10)) " &
             "SELECT CASE MinMax WHEN 'MAX' THEN MAX(ParName) ELSE MIN(ParName) END FROM SetParameter WHERE ParName IN ('testPar', 'testRunner')")
        Exec("INSERT INTO SetParameter(ParName, ParValue) VALUES (@p0, @p1)", "testPar", "x")
        ' RunGetDate_SP passes its first argument to the named procedure and returns the single
        ' value. Ordinally "testPar" sorts before "testRunner", so MAX gives testRunner and MIN
        ' gives testPar.
        Assert.Equal("testRunner", New ACCDAL.GetData().RunGetDate_SP("MAX", "test_MinMax"))
        Assert.Equal("testPar", New ACCDAL.GetData().RunGetDate_SP("MIN", "test_MinMax"))
    End Sub

    <Fact>
    Public Sub DepartmentsAreLoadedAddedChangedAndDeleted()
        Dim deps As New ACCDAL.BAS110
        Dim ds As DataSet = deps.CreateDataSet()
        ds.Tables("Department").Rows.Add("D01", "業務部")
        ds.Tables("Department").Rows.Add("D02", "會計部")
        ds.Tables("Department").Rows.Add("D03", "總務部")
        Assert.True(deps.UpdateData(ds), deps.GetMessage(True))
        ' The highest DepNo under D0 is D03, so AddNo gives D04.
        Assert.Equal("D04", deps.AddNo("D0"))
        Assert.False(deps.CheckDuplicate("D01"))

        deps.BegID = "D02"
        deps.EndID = "D03"
        ' The range D02 to D03 is inclusive at both ends.
        Assert.Equal(New Object() {"D02", "D03"}, deps.CreateDataSet().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("DepNo")).ToArray)
        ' Name1 matches part of DepName, and 會計 picks only 會計部.
        deps = New ACCDAL.BAS110 With {.Name1 = "會計"}
        ds = deps.CreateDataSet()
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("會計部", ds.Tables(0).Rows(0)("DepName"))

        ds.Tables(0).Rows(0)("DepNo") = "D12"
        ds.Tables(0).Rows(0)("DepName") = "財務部"
        Assert.True(deps.UpdateData(ds), deps.GetMessage(True))
        Assert.Equal("財務部", Scalar("SELECT DepName FROM Department WHERE DepNo = @p0", "D12"))
        Assert.True(deps.CheckDuplicate("D02"))

        ' Row 0 is now D12, which this delete removes.
        ds.Tables(0).Rows(0).Delete()
        Assert.True(deps.UpdateData(ds), deps.GetMessage(True))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM Department WHERE DepNo = @p0", "D12")))

        ds = deps.CreateDataSet()
        ds.Tables("Department").Rows.Add("D01", "重複")
        Assert.False(deps.UpdateData(ds))
        ' The duplicate D01 is refused with the same text ErrorCatch gives for error 2627.
        Assert.Equal("索引重覆！請重新輸入！", deps.GetMessage(True))
    End Sub

    <Fact>
    Public Sub UsersAreLoadedAddedChangedAndDeleted()
        Dim users As ACCDAL.SY110 = AddUser("U101", "User1", "pw")
        Dim maxId As String = CStr(Scalar("SELECT MAX(UserID) FROM Users"))
        ' AddUserID("") gives an ID that sorts after the highest UserID.
        Assert.True(String.CompareOrdinal(users.AddUserID(""), maxId) > 0)
        ' CheckUserID returns False when the ID is taken and True when it is free.
        Assert.False(users.CheckUserID("U101"))
        Assert.True(users.CheckUserID("U199"))
        users = New ACCDAL.SY110 With {.BegID = "U101", .EndID = "U101"}
        Dim ds As DataSet = users.CreateDataSet()
        Assert.Equal(1, ds.Tables("Users").Rows.Count)
        ds.Tables("Users").Rows(0)("UserID") = "U111"
        ds.Tables("Users").Rows(0)("PasswordCode") = "new"
        Assert.True(users.UpdateData(ds), users.GetMessage(True))
        Assert.True(New ACCDAL.UserAuth().LoginValidated("U111", "new"))
        ds.Tables("Users").Rows(0).Delete()
        Assert.True(users.UpdateData(ds), users.GetMessage(True))
        Assert.True(users.CheckUserID("U111"))

        users = AddUser("U101", "Checker101", "pw")
        ' UserName matches part of the name, so ecker1 finds Checker101.
        Assert.Equal(New Object() {"U101"}, New ACCDAL.SY110 With {.UserName = "ecker1"}.CreateDataSet().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("UserID")).ToArray)
        ds = users.CreateDataSet()
        ds.Tables("Users").Rows.Add("U101", "again", "pw")
        Assert.False(users.UpdateData(ds))
        Assert.Equal("索引重覆！請重新輸入！", users.GetMessage(True))
    End Sub

    <Fact>
    Public Sub StandInRollsBackKeepsChineseAndOpenRanges()
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Dim transaction As SqlTransaction = connection.BeginTransaction()
            Dim cmd As New SqlCommand("INSERT INTO Department(DepNo, DepName) VALUES ('X01', 'x')", connection, transaction)
            Assert.Equal(1, cmd.ExecuteNonQuery())
            transaction.Rollback()
        End Using
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM Department WHERE DepNo = 'X01'")))

        Dim deps As New ACCDAL.BAS110
        Dim ds As DataSet = deps.CreateDataSet()
        ds.Tables(0).Rows.Add("ZZ9", "中文部門")
        Assert.True(deps.UpdateData(ds), deps.GetMessage(True))
        Dim all As DataTable = New ACCDAL.BAS110().CreateDataSet().Tables(0)
        ' With no filter, BAS110 returns every Department row, and the Chinese name reads back
        ' unchanged.
        Assert.Equal(CInt(Scalar("SELECT COUNT(*) FROM Department")), all.Rows.Count)
        Assert.Equal("中文部門", all.Select("DepNo = 'ZZ9'")(0)("DepName"))
    End Sub

End Class
