<%@ WebService Language="VB" Class="WebInfo.Resource" %>
<%-- Stand-in for the vendor's web service that src/WSInfo/Resource.vb calls; its code is Resource.vb, built into bin/ by WebInfo.vbproj. --%>
