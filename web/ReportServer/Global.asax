<%@ Application Language="C#" Inherits="InnovatorReportServer.Global" %>
