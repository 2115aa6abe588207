<%@ WebService Class="DocumentLibrary.Lists" %>
