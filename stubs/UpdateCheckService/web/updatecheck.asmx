<%@ WebService Language="C#" Class="UpdateCheckStub.UpdateCheckService, UpdateCheckService" %>
<%-- Stand-in for the update web service (see UpdateCheckService.cs). --%>
