<%@ Page Language="C#" ValidateRequest="false" Inherits="Aras.Web.Server.InnovatorServer" %>
