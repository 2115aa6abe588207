<%@ Page Language="C#" Inherits="Aras.Server.Vault.TelrivexService" %>
