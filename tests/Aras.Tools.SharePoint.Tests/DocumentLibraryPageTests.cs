/*
 * Sends requests to the DedicatedUserHandler page through Site.Send, which answers a status and a
 * body. Headers carries every parameter in SP- headers: the action, the library URL and the
 * credentials. It adds the library id and the document name when a document is named. The tests
 * list the libraries, upload a document and download it again, and check the status answered for
 * bad input and an unreachable site.
 */
using System;
using System.Net;
using Tests.Shared;
using Xunit;

namespace Aras.Tools.SharePoint.Tests
{
    /// <summary>
    /// The dedicated-user page of the server application against the document-library stand-in
    /// that the start serves at /DocumentLibrary (its library "Shared Documents" holds Welcome.txt).
    /// </summary>
    public class DocumentLibraryPageTests
    {
        private const string Page = "/Server/SharePoint/DedicatedUserHandler.aspx";

        private static WebHeaderCollection Headers(string action, string docName = null)
        {
            var headers = new WebHeaderCollection
            {
                { "SP-Action", action }, { "SP-Url", Site.Url("/DocumentLibrary") },
                { "SP-User", "reader" }, { "SP-Password", "secret" }, { "SP-Domain", "LOCAL" }
            };
            // Only document actions get SP-DocLibId and SP-DocName. The library id is sent
            // URL-encoded, with %20 for the space in "Shared Documents".
            if (docName != null)
            {
                headers.Add("SP-DocLibId", "Shared%20Documents");
                headers.Add("SP-DocName", docName);
            }
            return headers;
        }

        [Fact]
        public void ListsTheDocumentLibraries()
        {
            var r = Site.Send(Page, headers: Headers("GetDocumentLibraries"));
            Assert.Equal(200, r.Status);
            Assert.Equal("<docLibs><lib name=\"Shared Documents\" id=\"Shared Documents\" /></docLibs>", r.Body);
        }

        [Fact]
        public void UploadsADocumentAndDownloadsItBack()
        {
            // A new GUID in each run's content shows that the downloaded body comes from this
            // upload and not from an earlier one.
            string content = "version " + Guid.NewGuid();
            Assert.Equal(200, Site.Send(Page, content, "application/octet-stream", Headers("UploadFile", "Welcome.txt")).Status);
            var download = Site.Send(Page, headers: Headers("DownloadFile", "Welcome.txt"));
            Assert.Equal(200, download.Status);
            Assert.Equal(content, download.Body);
        }

        [Fact]
        public void AnswersMissingInputAndDocumentsWithAnError()
        {
            var missing = Site.Send(Page, headers: Headers("DownloadFile", "Missing.txt"));
            // Missing.txt is not in the library, so the download is answered with 500.
            Assert.Equal(500, missing.Status);
            var noAction = Site.Send(Page, headers: new WebHeaderCollection { { "SP-Url", Site.Url("/DocumentLibrary") } });
            // This request has no SP-Action and no credentials, and is also answered with 500.
            Assert.Equal(500, noAction.Status);
            // A site that can't be reached answers as not found.
            var unreachable = Site.Send(Page, headers: new WebHeaderCollection
            {
                { "SP-Action", "GetDocumentLibraries" }, { "SP-Url", "http://127.0.0.1:1/DocumentLibrary" },
                { "SP-User", "reader" }, { "SP-Password", "secret" }, { "SP-Domain", "LOCAL" }
            });
            // Unlike the two errors above, a failed connection gives 404, not 500.
            Assert.Equal(404, unreachable.Status);
        }
    }
}
