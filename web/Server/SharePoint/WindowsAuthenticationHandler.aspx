<%@ Page Language="C#" Inherits="Aras.Tools.WindowsAuthenticationHandler" %>
