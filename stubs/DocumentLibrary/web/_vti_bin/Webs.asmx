<%@ WebService Class="DocumentLibrary.Webs" %>
