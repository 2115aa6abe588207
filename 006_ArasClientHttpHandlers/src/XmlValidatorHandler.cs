/*
 * Checks XML posted in the request body against schemas carried in that same body, and answers
 * with a small XML verdict. The constructor parses the body once. It loads the CDATA of every
 * schema element into a schema set and takes the CDATA of targetXml as the document to check.
 * Validate then loads that document with the schemas attached and reports problems through a
 * callback. Parse errors and validation errors share one flag and one message field, so the
 * response carries only the last message recorded.
 */
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Web;

namespace Aras.Client.HttpHandlers
{
    public class XmlValidatorHandler : IHttpHandler
    {
        #region IHttpHandler Members

        public bool IsReusable
        {
            get { return false; }
        }

        public void ProcessRequest(HttpContext context)
        {
            HttpRequest request = context.Request;
            var response = context.Response;
            var reader = new StreamReader(request.InputStream);

            response.ContentType = "text/xml";
            string inputXml = reader.ReadToEnd();
            response.Charset = "UTF-8";
            response.ContentEncoding = Encoding.UTF8;

            XmlValidator validator = new XmlValidator(inputXml);
            bool isValid = validator.Validate();

            response.Write(ShapeResponseXml(isValid, validator.ErrorMessage));
            response.End();
        }

        #endregion

        /// <summary>
        /// Produces Result, with an isvalid child holding "true" or "false". An errorMessage child
        /// is added only on failure, and it comes before isvalid.
        /// </summary>
        private static string ShapeResponseXml(bool isValid, string errorMessage)
        {
            XmlDocument xmlDom = new XmlDocument();

            XmlElement resultElem = xmlDom.CreateElement("Result");
            XmlElement isValidElem = (XmlElement)resultElem.AppendChild(xmlDom.CreateElement("isvalid"));

            if (!isValid)
            {
                XmlElement errorMessageElem = (XmlElement)resultElem.AppendChild(xmlDom.CreateElement("errorMessage"));
                errorMessageElem.InnerText = errorMessage;
                isValidElem.InnerText = "false";
            }
            else
            {
                isValidElem.InnerText = "true";
            }

            xmlDom.AppendChild(resultElem);
            return xmlDom.InnerXml;
        }

        private class XmlValidator
        {
            private string _xml;
            private string _errorMessage;
            XmlSchemaSet _shemaSet = new XmlSchemaSet();
            /// <summary>
            /// Starts true and is only ever set to false, by a parse error or a validation event. A
            /// validator instance is therefore used for one check.
            /// </summary>
            private bool _isValid = true;

            internal string ErrorMessage
            {
                get { return _errorMessage; }
            }

            internal XmlValidator(string xml)
            {
                try
                {
                    var doc = new XmlDocument();
                    // With no resolver, external DTDs or entities referenced by the posted body
                    // are not fetched.
                    doc.XmlResolver = null;
                    doc.LoadXml(xml);
                    Initialize(doc);
                }
                catch (XmlException e)
                {
                    _isValid = false;
                    _errorMessage = e.Message;
                }
            }

            private void Initialize(XmlDocument dom)
            {
                // Matches unprefixed schema elements at any depth. Each one needs a CDATA section
                // as its first child, or the cast throws.
                var nodes = dom.SelectNodes("//schema");
                _shemaSet.XmlResolver = null;
                for (int i = 0; i < nodes.Count; i++)
                {
                    XmlElement node = (XmlElement)nodes.Item(i);
                    var text = ((XmlCDataSection)node.FirstChild).InnerText;
                    using (var stringReader = new StringReader(text))
                    {
                        _shemaSet.Add(node.GetAttribute("namespace"), XmlReader.Create(stringReader));
                    }
                }
                // A targetXml element whose first child is CDATA is required. If it is missing,
                // this throws rather than recording an error.
                XmlElement target = (XmlElement)dom.SelectSingleNode("//targetXml");
                _xml = ((XmlCDataSection)target.FirstChild).InnerText;
            }

            internal bool Validate()
            {
                // If the constructor already failed to parse the body, its parse message is kept
                // and validation is skipped.
                if (!_isValid)
                {
                    return _isValid;
                }
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                // Attaching the schema set does not validate during LoadXml. Checking happens only
                // in doc.Validate below.
                doc.Schemas = _shemaSet;
                try
                {
                    doc.LoadXml(_xml);
                }
                catch (XmlException e)
                {
                    _isValid = false;
                    _errorMessage = e.Message;
                    return _isValid;
                }
                ValidationEventHandler eventHandler = new ValidationEventHandler(ValidationEventHandler);
                // The callback runs once per reported issue and overwrites the message. It ignores
                // severity, so warnings also mark the document invalid.
                doc.Validate(eventHandler);
                return _isValid;
            }

            private void ValidationEventHandler(object sender, ValidationEventArgs e)
            {
                _isValid = false;
                _errorMessage = e.Message;
            }
        }
    }
}
