<%@ Page Language="C#" Inherits="Aras.Tools.DedicatedUserHandler" %>
