' Acts as a SOAP client proxy, built on SoapHttpClientProtocol, for a remote service with three
' operations. They return a product information URL, return a news DataSet for a given ID, and
' check a registration code against a company name. Each operation comes as a blocking call plus a
' Begin/End pair. All three forms pass the same operation name and argument array to the base
' class, and the result is element 0 of the returned array. The constructor fixes the endpoint
' address, which callers can change through Url before calling.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSInfo

    ''' <summary>
    ''' The binding is document/literal wrapped; each method's attribute supplies its SOAPAction and
    ''' its request and response namespaces.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ResourceSoap", [Namespace]:="http://tempuri.org/DorneVexWebInfo/Resource")>  _
    Public Class Resource
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            Me.Url = "http://webinfo.example/Resource.asmx"
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DorneVexWebInfo/Resource/GetProductInfoUrl", RequestNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", ResponseNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductInfoUrl() As String
            ' An empty object array sends the operation with no arguments.
            Dim results() As Object = Me.Invoke("GetProductInfoUrl", New Object(-1) {})
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' The callback and state are passed through unchanged. EndGetProductInfoUrl must receive
        ''' the IAsyncResult returned by this call.
        ''' </summary>
        Public Function BeginGetProductInfoUrl(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetProductInfoUrl", New Object(-1) {}, callback, asyncState)
        End Function

        ''' <summary>
        ''' EndInvoke blocks until the matching request completes and returns its result array.
        ''' </summary>
        Public Function EndGetProductInfoUrl(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DorneVexWebInfo/Resource/GetNews", RequestNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", ResponseNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetNews(ByVal News_ID As Integer) As System.Data.DataSet
            ' The order of values in the array must match the operation's parameter order.
            Dim results() As Object = Me.Invoke("GetNews", New Object() {News_ID})
            Return CType(results(0),System.Data.DataSet)
        End Function

        Public Function BeginGetNews(ByVal News_ID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the same argument array as GetNews but returns at once; EndGetNews supplies
            ' the DataSet.
            Return Me.BeginInvoke("GetNews", New Object() {News_ID}, callback, asyncState)
        End Function

        Public Function EndGetNews(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DorneVexWebInfo/Resource/CheckValid", RequestNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", ResponseNamespace:="http://tempuri.org/DorneVexWebInfo/Resource", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckValid(ByVal RegisterCode As String, ByVal CompanyName As String) As Boolean
            ' The two strings are sent in the order given, as the operation's two parameters.
            Dim results() As Object = Me.Invoke("CheckValid", New Object() {RegisterCode, CompanyName})
            ' With Option Strict Off, this conversion is checked only at run time.
            Return CType(results(0),Boolean)
        End Function

        Public Function BeginCheckValid(ByVal RegisterCode As String, ByVal CompanyName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The asynchronous form of CheckValid; its result comes from EndCheckValid with the
            ' IAsyncResult returned here.
            Return Me.BeginInvoke("CheckValid", New Object() {RegisterCode, CompanyName}, callback, asyncState)
        End Function

        Public Function EndCheckValid(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
    End Class

End Namespace
