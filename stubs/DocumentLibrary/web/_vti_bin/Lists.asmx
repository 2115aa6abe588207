<%@ WebService Class="DocumentLibrary.Lists" %>
<%-- Stand-in for the document-library server's Lists service (see stubs/DocumentLibrary/Lists.cs). --%>
