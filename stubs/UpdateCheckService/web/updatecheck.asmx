<%@ WebService Language="C#" Class="UpdateCheckStub.UpdateCheckService, UpdateCheckService" %>
<%-- Stand-in for the maker's update web service (see UpdateCheckService.cs). --%>
