<%@ Application Language="C#" Inherits="Aras.Server.Core.InnovatorGlobal" %>
