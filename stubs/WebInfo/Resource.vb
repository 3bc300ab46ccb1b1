' Stand-in for the vendor's web service (see Resource.asmx).
<WebService([Namespace]:="http://tempuri.org/DorneVexWebInfo/Resource")>
<WebServiceBinding(Name:="ResourceSoap")>
Public Class Resource
    Inherits WebService

    <WebMethod()>
    Public Function GetProductInfoUrl() As String
        Return ConfigurationManager.AppSettings("ProductInfoUrl")
    End Function

    <WebMethod()>
    Public Function GetNews(ByVal News_ID As Integer) As DataSet
        Dim ds As New DataSet("NewsData")
        Dim t As DataTable = ds.Tables.Add("News")
        t.Columns.Add("News_ID", GetType(Integer))
        t.Columns.Add("Seq", GetType(Integer))
        t.Columns.Add("Title", GetType(String))
        t.Columns.Add("Content", GetType(String))
        t.Columns.Add("NewsDate", GetType(Date)).DateTimeMode = DataSetDateTime.Unspecified
        ds.ReadXml(Server.MapPath("News.xml"), XmlReadMode.IgnoreSchema)
        For Each r As DataRow In t.Select("News_ID <> " & News_ID)
            r.Delete()
        Next
        ds.AcceptChanges()
        Return ds
    End Function

    <WebMethod()>
    Public Function CheckValid(ByVal RegisterCode As String, ByVal CompanyName As String) As Boolean
        Return False
    End Function
End Class
