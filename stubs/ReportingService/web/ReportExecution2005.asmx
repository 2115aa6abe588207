<%@ WebService Language="C#" Class="ReportingServiceStub.ReportExecutionService, ReportingService" %>
<%-- Stand-in for the outside reporting service's execution endpoint (see ReportExecutionService.cs). --%>
