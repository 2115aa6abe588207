<%@ WebService Language="C#" Class="ConversionServiceStub.ConversionService, ConversionService" %>
<%-- Stand-in for the outside conversion server's web service (see ConversionService.cs). --%>
