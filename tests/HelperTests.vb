<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What needs no database: the helpers of Utility and AccDataHelper, ErrorCatch and the current
' user.
Public Class HelperTests

    <Fact>
    Public Sub UtilityFormatsDatesAndRoundsValues()
        Dim util As New ACCDAL.Utility
        ' AutoDateToString writes yyyyMMdd with zero padding.
        Assert.Equal("20240305", util.AutoDateToString(New DateTime(2024, 3, 5)))
        Assert.Equal("20241231", util.AutoDateToString(New DateTime(2024, 12, 31)))
        ' FormatDateString turns a date with dashes and unpadded parts into yyyy/MM/dd.
        Assert.Equal("2024/03/05", util.FormatDateString("2024-3-5"))
        Assert.Equal(2.35, util.RoundValue(2.345, 2))
        ' Halves do not all round away from zero: -2.5 gives -2.
        Assert.Equal(-2.0, util.RoundValue(-2.5))
        Assert.Equal(0.0, util.RoundValue(0, 2))
        ' A digits value of -1 still rounds 7.6 to the whole number 8, not to tens.
        Assert.Equal(8.0, util.RoundValue(7.6, -1))
    End Sub

    <Fact>
    Public Sub ErrorCatchTranslatesKnownNumbersAndKeepsOthers()
        Dim catcher As New ACCDAL.ErrorCatch
        ' The indexer takes an error number and message text. Number 2627 gives fixed text, 547
        ' picks its text from the table named in the message, 515 picks from the column named, and
        ' other numbers return the message unchanged.
        Assert.Equal("索引重覆！請重新輸入！", catcher(2627, "Duplicate entry"))
        Assert.Equal("儲存失敗！因為【人員基本資料檔】裡有這個關係編號的資料！",
                     catcher(547, "衝突發生在資料庫 ""X""，資料表 'QCF220', column 'RelationID'。"))
        Assert.Equal("儲存失敗！因為【關係種類】裡有這個關係大類的資料！",
                     catcher(547, "衝突發生在資料庫 ""X""、資料表 ""QCF100""，資料行 'CategoryNo1'。陳述式已經結束。"))
        Assert.Equal("存取失敗！因為【關係等級】輸入錯誤！", catcher(515, "不允許資料行 'LevelNo', 為 NULL"))
        Assert.Equal("存取失敗！因為【關係編號】輸入錯誤！", catcher(515, "INSERT 陳述式會導致 column 'RelationID',資料表 'QCF220'; 不允許資料行有 NULL 值。"))
        Assert.Equal("other text", catcher(50000, "other text"))
    End Sub

    <Fact>
    Public Sub AccDataHelperConvertsRocDates()
        Dim helper As New ACCDAL.AccDataHelper
        ' ROC years: 2024 minus 1911 gives 113.
        Assert.Equal("113-03-05", helper.DateToString(New Date(2024, 3, 5)))
        Assert.Equal(New DateTime(2024, 3, 5), helper.StringToDate("113-03-05"))
        ' Days and months out of range roll over. February 2024 has 29 days, so day 30 becomes
        ' March 1. Month 13 becomes January 2025, and day 0 becomes February 29.
        Assert.Equal(New DateTime(2024, 3, 1), helper.StringToDate("113-02-30"))
        Assert.Equal(New DateTime(2025, 1, 1), helper.StringToDate("113-13-01"))
        Assert.Equal(New DateTime(2024, 2, 29), helper.StringToDate("113-03-0"))
    End Sub

    <Fact>
    Public Sub CurrentUserFollowsThePrincipal()
        Dim app As New ACCDAL.WinAppHelper
        app.SetPrincipal("U001")
        ' A principal set through either WinAppHelper or SecUser is read back by both classes'
        ' shared members.
        Assert.Equal("U001", ACCDAL.WinAppHelper.GetCurrentUserNo)
        Dim sec As New ACCDAL.SecUser
        sec.SetPrincipal("U002")
        Assert.Equal("U002", ACCDAL.SecUser.GetUserName())
        Assert.Equal("U002", ACCDAL.WinAppHelper.GetCurrentUserNo)
        ACCDAL.Profile.GetProfile().Name = "Boss"
        Assert.Same(ACCDAL.Profile.GetProfile(), ACCDAL.Profile.GetProfile())
        Assert.Equal("Boss", ACCDAL.Profile.GetProfile().Name)
    End Sub

End Class
