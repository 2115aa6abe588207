<%@ Page Language="C#" AutoEventWireup="false" Inherits="InnovatorReportServer.Render" %>
