<%@ WebService Language="C#" Class="TruCoreStub.Service, TruCoreService" %>
