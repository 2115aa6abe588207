/*
 * Sends local files over requests built by ClientRequest, so they carry the control's headers and
 * cookies. The PUT overload streams one file as the raw body and only checks the status. The form
 * overloads write a multipart body with one part per table entry and return the response text. The
 * single-field overload wraps its path in a one-entry table.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace Aras.Utils
{
    /// <summary>
    /// Sends local files to a server address: one file written there as is (PUT), or files posted
    /// as a form (multipart/form-data), each under its field name, the server's answer returned.
    /// </summary>
    internal class FileUpload
    {
        private readonly Uri uri;

        public FileUpload(Uri uri)
        {
            this.uri = uri;
        }

        public void UploadFile(string path, List<IClientData> clientData, ICredentials credentials)
        {
            HttpWebRequest request = ClientRequest.Create(uri, clientData, credentials);
            request.Method = "PUT";
            // Overwrite: F is the WebDAV header asking the server not to replace an existing
            // resource. A refusal comes back as a WebException from ClientRequest.GetResponse.
            request.Headers.Add("Overwrite", "F");
            using (Stream output = request.GetRequestStream())
            using (FileStream input = File.OpenRead(path))
                input.CopyTo(output);
            // The request stream is already closed here, which completes the body. The response is
            // checked only for an error status and then closed.
            ClientRequest.GetResponse(request).Close();
        }

        public string UploadFile(string path, string fieldName, List<IClientData> clientData)
        {
            Hashtable files = new Hashtable();
            files[fieldName] = path;
            return UploadFiles(files, clientData);
        }

        /// <summary>
        /// The keys are the field names, the values the files' paths.
        /// </summary>
        public string UploadFiles(Hashtable files, List<IClientData> clientData)
        {
            // A new GUID in N form, 32 hex digits, keeps the boundary from appearing in the file
            // bytes in practice.
            string boundary = "----" + Guid.NewGuid().ToString("N");
            HttpWebRequest request = ClientRequest.Create(uri, clientData, null);
            request.Method = "POST";
            request.ContentType = "multipart/form-data; boundary=" + boundary;
            using (Stream output = request.GetRequestStream())
            {
                foreach (DictionaryEntry file in files)
                {
                    // Each part header gives the field name and only the file's name, without
                    // folders: C:\docs\a.pdf gives filename="a.pdf".
                    Write(output, "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + file.Key + "\"; filename=\""
                        + Path.GetFileName((string)file.Value) + "\"\r\nContent-Type: application/octet-stream\r\n\r\n");
                    using (FileStream input = File.OpenRead((string)file.Value))
                        input.CopyTo(output);
                    // A CRLF ends the part's bytes before the next boundary line.
                    Write(output, "\r\n");
                }
                // The closing boundary, with its trailing --, ends the body. The using then closes
                // the request stream, which has to happen before the response is requested.
                Write(output, "--" + boundary + "--\r\n");
            }
            using (WebResponse response = ClientRequest.GetResponse(request))
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        private static void Write(Stream output, string text)
        {
            // Header text is written as UTF-8, so a non-ASCII file name goes out as raw UTF-8
            // bytes.
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            output.Write(bytes, 0, bytes.Length);
        }
    }
}
