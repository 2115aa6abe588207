/*
 * Runs a stored Report against the request item and returns its output. GetReport fetches the
 * report's query and stylesheet; Main then builds the data document, either from the item itself
 * or by applying the substituted query, and passes it to Transform. A fault at any step ends the
 * run: one from the report lookup is thrown, one from the query is returned as the response.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Xsl;

namespace Aras.Server.Core
{
    /// <summary>
    /// Runs a Report on the server for the request item: the report's query, with the item's
    /// values substituted for its ${xpath} tokens, is applied, and the result is transformed by the
    /// report's stylesheet. The report is named by the report_id or report_name property.
    /// </summary>
    internal class RunReport : CCProxy, IInternalMethod
    {
        internal RunReport(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var contextItem = CCO.XML.GetNotNullRequestItem(inDom);
            var report = GetReport(contextItem);

            var data = XML.CreateNewXMLDocument();
            var query = CCO.XML.GetItemProperty(report, "report_query");
            if (string.IsNullOrEmpty(query))
            {
                // With no query, the data is just the request item, imported under the element
                // MakeBordersInternal creates in the new document.
                XML.ImportNode(contextItem, data, MakeBordersInternal(data));
            }
            else
            {
                var queryDom = XML.CreateNewXMLDocument();
                queryDom.LoadXml(CCO.Transformation.Substitution(query, true, "Item", contextItem));
                // A query holding a bare Item is wrapped, so <Item type='Part' action='get'/>
                // becomes <AML><Item type='Part' action='get'/></AML> before it is applied.
                if (queryDom.DocumentElement.Name != "AML")
                {
                    queryDom.LoadXml("<AML>" + queryDom.OuterXml + "</AML>");
                }
                CCO.Utilities.ApplyAML(queryDom, data);
                // The fault response is returned as it is, and the stylesheet is never run on it.
                if (XML.HasAnyFault(data))
                {
                    XML.CopyXmlDocument(outDom, data);
                    return;
                }
            }

            var stylesheet = CCO.XML.GetItemProperty(report, "xsl_stylesheet");
            if (string.IsNullOrEmpty(stylesheet))
            {
                // With no stylesheet, the caller receives the query result or imported item
                // untransformed.
                XML.CopyXmlDocument(outDom, data);
                return;
            }
            XML.SetResultInternal(outDom, Transform(stylesheet, data));
        }

        private XmlElement GetReport(XmlElement contextItem)
        {
            // The select limits the fetch to the three fields Main reads.
            var request = XML.CreateNewXMLDocument("<Item type='Report' action='get' select='name,report_query,xsl_stylesheet'/>");
            var reportId = CCO.XML.GetItemProperty(contextItem, "report_id");
            if (!string.IsNullOrEmpty(reportId))
            {
                request.DocumentElement.SetAttribute("id", reportId);
            }
            else
            {
                // report_id wins when both are given; with neither, the lookup is by an empty
                // name.
                XML.SetItemProperty(request.DocumentElement, "name", CCO.XML.GetItemProperty(contextItem, "report_name") ?? "");
            }
            var result = XML.CreateNewXMLDocument();
            CCO.GetItem.GetItemInternal(request, result);
            if (XML.HasAnyFault(result))
            {
                throw new InnovatorServerException(result);
            }
            return CCO.XML.GetNotNullResponseItem(result);
        }

        /// <summary>
        /// The stylesheet may neither run scripts nor load other documents.
        /// </summary>
        private static string Transform(string stylesheet, XmlDocument data)
        {
            var transform = new XslCompiledTransform();
            // The stylesheet text itself is read with DTDs refused and no resolver, so it can pull
            // in no external entities.
            using (var reader = XmlReader.Create(new StringReader(stylesheet), new XmlReaderSettings { XmlResolver = null, DtdProcessing = DtdProcessing.Prohibit }))
            {
                transform.Load(reader, XsltSettings.Default, null);
            }
            using (var writer = new StringWriter(System.Globalization.CultureInfo.InvariantCulture))
            {
                // No argument list is passed, and the writer formats with the invariant culture.
                transform.Transform(data, null, writer);
                return writer.ToString();
            }
        }
    }
}
