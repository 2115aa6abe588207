<%@ WebService Class="DocumentLibrary.Webs" %>
<%-- Stand-in for the document-library server's Webs service (see stubs/DocumentLibrary/Webs.cs). --%>
