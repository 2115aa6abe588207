/*
 * Holds one list item's field values, taken from a row of a list-items response, and turns its
 * ServerUrl value into an absolute file address for download or upload. SPDocumentLibrary builds
 * each instance from a row and the field definitions that were requested, so only those fields can
 * be read back. File transfers reuse the credentials of the owning library's site.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using System.Globalization;
using System.Xml;
using System.Web;
using System.IO;
using Aras.WebServices.Sharepoint;
using Aras.Utils;
using Aras.Net;

namespace Aras.Tools
{
    public class SPDocument
    {
        /// <summary>
        /// Prepended to each field name to form the row attribute name, so the field ID is read
        /// from the attribute ows_ID.
        /// </summary>
        const string ATTR_SUFFIX = "ows_";
        readonly SPDocumentLibrary _parentLib;
        /// <summary>
        /// Maps each field name to its string value; fields absent from the row are left out, so
        /// lookups for them yield null.
        /// </summary>
        readonly Hashtable _properties = new Hashtable();

        internal SPDocument(SPDocumentLibrary parent, XmlElement row, ArrayList fieldDefs) {
            _parentLib = parent;
            string attrDocumentId = String.Format(CultureInfo.InvariantCulture, "{0}ID", ATTR_SUFFIX);
            string documentId = row.GetAttribute(attrDocumentId);

            // Every row must carry an ID, because that ID also forms the prefix stripped from the
            // values.
            if (documentId.Length == 0) {
                throw new FormatException("Document ID is not defined");
            }
            string attrPrefix = ATTR_SUFFIX;
            // A value that begins with the item's own ID and ";#" loses that prefix. With ID 5,
            // "5;#Docs/a.docx" becomes "Docs/a.docx". The match ignores case.
            string value_prefix = String.Format(CultureInfo.InvariantCulture, "{0};#", documentId);

            foreach (SPField fieldDef in fieldDefs)	{
                string attrName = String.Format(CultureInfo.InvariantCulture, "{0}{1}", attrPrefix, fieldDef.Name);
                string value = null;
                if (attrName == attrDocumentId) {
                    value = documentId;
                } else if (row.GetAttributeNode(attrName) != null) {
                    value = row.GetAttribute(attrName);
                    if (value.StartsWith(value_prefix, StringComparison.OrdinalIgnoreCase)) {
                        value = value.Substring(value_prefix.Length);
                    }
                }
                if (value != null) {
                    // Hashtable.Add throws if two definitions share a name.
                    _properties.Add(fieldDef.Name, value);
                }
            }
        }
        
        /// <summary>
        /// A null definition yields an empty string, while an unknown name yields null.
        /// </summary>
        public string GetPropertyValue(SPField fieldDef) {
            if(fieldDef == null) {
                return string.Empty;
            }
            return (string)_properties[fieldDef.Name];
        }

        public string GetPropertyValue(string fieldName) {
            return (string)_properties[fieldName];
        }

        public void DownloadFile(HttpResponse response) {
            Uri fileUri = new Uri(GetFileFullUrl());
            FileDownload.DownloadFile(fileUri, response, _parentLib.ParentSite.Credentials);
        }

        public void UploadFile(Stream file) {
            Uri fileUri = new Uri(GetFileFullUrl());
            FileUpload fileUpload = new FileUpload(fileUri);
            fileUpload.UploadFile(file, _parentLib.ParentSite.Credentials);
        }

        private string GetFileFullUrl() {
            SPSite site = _parentLib.ParentSite;
            string serverUrl = GetPropertyValue("ServerUrl");
            if (!serverUrl.StartsWith("/", StringComparison.OrdinalIgnoreCase)) {
                serverUrl = String.Format(CultureInfo.InvariantCulture, "/{0}", serverUrl);
            }

            string protocol = String.Empty;
            if (site.Url.StartsWith("http://", StringComparison.OrdinalIgnoreCase)) {
                protocol = "http://";
            } else if (site.Url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) {
                protocol = "https://";
            }
            
            // With no recognised scheme, protocol is empty, so IndexOf returns 0 and Remove
            // deletes nothing, which keeps the whole URL.
            var remainder = site.Url.Remove(
                site.Url.IndexOf(protocol, StringComparison.OrdinalIgnoreCase), protocol.Length);

            var slashIndex = remainder.IndexOf("/", StringComparison.OrdinalIgnoreCase);

            var serverName = String.Copy(remainder);

            if (slashIndex != -1) {
                serverName = serverName.Remove(slashIndex);
            }

            if (String.IsNullOrEmpty(protocol)) {
                protocol = "http://";
            }

            string serverHost = String.Format(CultureInfo.InvariantCulture, "{0}{1}", protocol, serverName);

            string fileFullPath = String.Format(CultureInfo.InvariantCulture, "{0}{1}", serverHost, serverUrl);

            return fileFullPath;
        }
    }
}
