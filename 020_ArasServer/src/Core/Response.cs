/*
 * Turns a handler's result into an HTTP reply. XMLResponse writes an XmlDocument as UTF-8 text/xml
 * with debug and trace logging. MetadataCachableResponse adds public caching with max-age and an
 * ETag built from the document's hash, answering a matching If-None-Match with 304 and no body.
 * ObjectResponse only hands back an in-memory object. Emission first runs InitContext, which casts
 * the context and sets headers, so subclasses shape headers by overriding SetupResponseHeaders.
 */
using System;
using System.Globalization;
using System.Text;
using System.Diagnostics;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
    class XMLResponse : IResponse
    {
        protected XmlDocument Response;

        internal XMLResponse(XmlDocument response)
        {
            this.Response = response;
        }

        /// <summary>
        /// Ignores context and returns the stored document, which may be null.
        /// </summary>
        public virtual object GetResponse(object context)
        {
            return this.Response;
        }

        public virtual void EmitResponse(object context)
        {
            // InitContext must run before anything is written, because it casts the context and
            // sets headers; a context that is not a CallContext makes the cast throw.
            CallContext CCO = this.InitContext(context);

            //* request emission logging. When and how long ago the request started.
            if (CCO.Logger.debuglogp())
            {
                //* current running time of request
                CCO.Logger.debuglog("performance", Aras.Server.Core.Utilities.TickDiff(Environment.TickCount, CCO.Logger.start_soap_ticks));
                //* these are seconds
                if (CCO.Logger.start_soap_cpu >= 0)
                {
                    CCO.Logger.debuglog("cputime", Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds - CCO.Logger.start_soap_cpu);
                }
            }

            CCO.ContextII.WriteTrace("Enter", "emit_response");

            // A null document and a document with no root element are only traced and logged; no
            // body is written in either case.
            if (this.Response == null)
            {
                CCO.ContextII.WriteTrace("emit_response", "NULL responseDom");
                if (CCO.Logger.debuglogp())
                {
                    CCO.Logger.debuglog("responseDom", "NULL");
                }
            }
            else if (this.Response.DocumentElement == null)
            {
                CCO.ContextII.WriteTrace("emit_response", "NULL responseDom.DocumentElement");
                if (CCO.Logger.debuglogp())
                {
                    CCO.Logger.debuglog("responseDom", "Empty");
                }
            }
            else
            {
                // A nonzero fault only adds its readable message to the trace; the document is
                // still written out unchanged.
                if (XML.HasNonZeroFault(this.Response))
                {
                    CCO.ContextII.WriteTrace("fault_details", XML.GetHumanReadableFaultMessage(this.Response));
                }

                XmlDocumentToResponse(this.Response, CCO.Response);
				if (CCO.Logger.debuglogp())
				{
					CCO.Logger.debuglog("responseDom", this.Response);
				}
			}

            CCO.Logger.DebugLogEndUp();
            CCO.ContextII.WriteTrace("Exit", "emit_response");
        }

        protected virtual CallContext InitContext(object context)
        {
            CallContext newContext = (CallContext)context;
            this.SetupResponseHeaders(newContext.Response);
            return newContext;
        }
        protected virtual void SetupResponseHeaders(HttpResponse response)
        {
            response.ContentEncoding = Encoding.UTF8;
            response.ContentType = "text/xml";
            response.Charset = "utf-8";
            response.Expires = 0;
        }

        /// <summary>
        /// The XML declaration is omitted and output goes straight to the response's text writer;
        /// disposing the writer flushes it.
        /// </summary>
        protected static void XmlDocumentToResponse(XmlDocument xmlDoc, HttpResponse response)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;
            using (XmlWriter writer = XmlWriter.Create(response.Output, settings))
            {
                xmlDoc.Save(writer);
            }
        }
    }

    /// <summary>
    /// Metadata reply that browsers and proxies may cache; maxAge, in seconds, goes into the
    /// max-age cache extension.
    /// </summary>
    class MetadataCachableResponse : XMLResponse
    {
        private readonly int _maxAge;

        internal MetadataCachableResponse(XmlDocument response, int maxAge) : base(response)
        {
            _maxAge = maxAge;
        }

        public override object GetResponse(object context)
        {
            return this.Response;
        }

        public override void EmitResponse(object context)
        {
            CallContext CCO = this.InitContext(context);
            // InitContext sets status 304 when the client's ETag matches; the body is then skipped
            // and the client keeps its cached copy.
            if (CCO.Response.StatusCode != 304)
                XmlDocumentToResponse(this.Response, CCO.Response);
        }

        protected override CallContext InitContext(object context)
        {
            CallContext newContext = base.InitContext(context);

            string requestEtag = newContext.Request.Headers.Get("If-None-Match");

            // Equal inner XML gives an equal tag. With no If-None-Match header, the tag is sent
            // and the body is written.
            int currentEtag = this.Response.InnerXml.ToString().GetHashCode();

            if (string.IsNullOrEmpty(requestEtag))
            {
                newContext.Response.Cache.SetETag(currentEtag.ToString(CultureInfo.InvariantCulture));
                return newContext;
            }

            // The header must be a plain decimal integer, as sent below; quotes or other text make
            // int.Parse throw a FormatException.
            int parsedRequestEtag = int.Parse(requestEtag, CultureInfo.InvariantCulture);

            // On a mismatch the new tag is sent and the full body is written.
            if (parsedRequestEtag != currentEtag)
            {
                newContext.Response.Cache.SetETag(currentEtag.ToString(CultureInfo.InvariantCulture));
                return newContext;
            }

            // A matching ETag sends 304, and EmitResponse then writes no body.
            newContext.Response.StatusCode = 304;
            return newContext;
        }

        /// <summary>
        /// Unlike the base, sets no Expires value, so public cacheability and max-age alone govern
        /// caching.
        /// </summary>
        protected override void SetupResponseHeaders(HttpResponse resp)
        {
            resp.ClearHeaders();
            // Clear the Headers of the HttpResponse
            resp.ContentEncoding = Encoding.UTF8;
            resp.ContentType = "text/xml";
            resp.Charset = "utf-8";
            resp.Cache.SetCacheability(HttpCacheability.Public);
            resp.Cache.AppendCacheExtension(string.Format(CultureInfo.InvariantCulture, "max-age={0}", _maxAge));
        }
    }

    /// <summary>
    /// Wraps any result for in-process callers; it can only be read back through GetResponse, and
    /// EmitResponse always throws NotSupportedException.
    /// </summary>
    class ObjectResponse : IResponse
    {
        protected object Response;

        internal ObjectResponse(object response)
        {
            this.Response = response;
        }

        public virtual object GetResponse(object context)
        {
            return this.Response;
        }

        public virtual void EmitResponse(object context)
        {
            throw new NotSupportedException("Object response cannot be emitted.");
        }
    }
}
