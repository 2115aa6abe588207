/*
 * Wraps one SharePoint site read from an XML site node, holding its URL, title and credentials,
 * and asks the Lists web service for its document libraries. GetDocumentLibrary fetches the full
 * list again on each call and picks one by Id.
 */
using System;
using System.Collections;
using System.Linq;
using System.Net;
using System.Xml;

namespace Aras.Tools
{
    public class SPSite
    {
        public string Url { get; private set; }
        public string Title { get; private set; }
        internal ICredentials Credentials { get; private set; }

        /// <summary>
        /// The node must carry both Url and Title attributes, or the missing attribute comes back
        /// as null and reading Value throws.
        /// </summary>
        internal SPSite(ICredentials credential, XmlNode siteNode)
        {
            Url = SPConnector.EscapeUrl(siteNode.Attributes["Url"].Value);
            Title = siteNode.Attributes["Title"].Value;
            Credentials = credential;
        }

        public ArrayList GetDocumentLibraries()
        {
            ArrayList documentLibraries = new ArrayList();

            using (Aras.WebServices.Sharepoint.Lists SPLists = new Aras.WebServices.Sharepoint.Lists(Url))
            {
                SPLists.Credentials = Credentials;
                XmlNode listCollection = SPLists.GetListCollection();

                // local-name() matches List elements whatever their namespace, and BaseType='1'
                // keeps only document libraries.
                XmlNodeList lists = listCollection.SelectNodes("*[local-name()='List' and @BaseType='1']");

                foreach (XmlNode list in lists)
                {
                    documentLibraries.Add(new SPDocumentLibrary(this, list));
                }
            }

            return documentLibraries;
        }

        public SPDocumentLibrary GetDocumentLibrary(string id)
        {
            var documentLibraries = GetDocumentLibraries();

            // Both sides are upper-cased so the match ignores case; gives null when nothing
            // matches.
            return documentLibraries
                .Cast<SPDocumentLibrary>()
                .FirstOrDefault(docLib => docLib.Id.ToUpperInvariant() == id.ToUpperInvariant());
        }

        public override string ToString()
        {
            return Title;
        }
    }
}
