<%@ WebService Language="C#" Class="TruCoreStub.Service, TruCoreService" %>
<%-- Stand-in for the outside TruCore exchange web service (see Service.cs). --%>
