Imports Microsoft.Win32

' The vendor's web service (through its stand-in) and the registration class that asks it.
Public Class WebInfoTests

    ''' <summary>
    ''' Checks that the product info URL is an http address, and that the Begin/End asynchronous
    ''' pair returns the same string as the direct call.
    ''' </summary>
    <Fact>
    Public Sub ProductInfoUrlDirectAndAsync()
        KeepingAppConfig(
            Sub()
                Dim service As New ACCDAL.WSInfo.Resource
                Dim url As String = service.GetProductInfoUrl()
                Assert.StartsWith("http://", url)
                Assert.Equal(url, service.EndGetProductInfoUrl(service.BeginGetProductInfoUrl(Nothing, Nothing)))
            End Sub)
    End Sub

    <Fact>
    Public Sub NewsHoldsTheRowsOfOneId()
        KeepingAppConfig(
            Sub()
                Dim service As New ACCDAL.WSInfo.Resource
                Dim news As DataTable = service.GetNews(1).Tables(0)
                Assert.Equal(2, news.Rows.Count)
                ' Every row returned for id 1 carries News_ID 1, while id 9 gives an empty table
                ' rather than an error.
                Assert.All(news.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(1, CInt(r("News_ID"))))
                Assert.Equal(0, service.GetNews(9).Tables(0).Rows.Count)
                ' Through the asynchronous pair, id 2 yields exactly one row.
                Assert.Equal(1, service.EndGetNews(service.BeginGetNews(2, Nothing, Nothing)).Tables(0).Rows.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub LicenceServerRefusesAndRegistrationStoresZero()
        ' Passing False means a missing key raises no error, so the test always starts with no
        ' stored QBoss registry key.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\QBoss", False)
        Dim register As New ACCDAL.QBossRegister
        ' With no key present, GetQBossValue reports "1".
        Assert.Equal("1", register.GetQBossValue())
        Dim sy As New ACCDAL.SY150 With {.CompanyName = "測試公司", .RegisterCode = "ABC1234567"}
        sy.UpdateRegisterData2()
        KeepingAppConfig(
            Sub()
                ' The service refuses this code and company pair, as the two asserts below show
                ' for the direct and the asynchronous call.
                register.IsValid()
                Dim service As New ACCDAL.WSInfo.Resource
                Assert.False(service.CheckValid("ABC1234567", "測試公司"))
                Assert.False(service.EndCheckValid(service.BeginCheckValid("ABC1234567", "測試公司", Nothing, Nothing)))
            End Sub)
        ' After the refused check, the stored value reads "0".
        Assert.Equal("0", register.GetQBossValue())
    End Sub

End Class
