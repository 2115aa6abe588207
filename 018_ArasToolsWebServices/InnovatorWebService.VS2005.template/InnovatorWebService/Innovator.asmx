<%@ WebService Language="C#" CodeBehind="~/App_Code/Innovator.asmx.cs" Class="Aras.Tools.WebServices.GeneratedService" %>
