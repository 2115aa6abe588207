// Stand-in for the outside reporting service's execution endpoint (ReportExecution2005.asmx of a
// report server) that 003's Render.aspx calls through its proxy
// Microsoft.ReportingService2005.ReportExecutionService: SOAP 1.1, LoadReport opens one of the
// reports under Reports/ (a report path /Folder/Name is the file Reports/Folder/Name.xml) and
// answers an ExecutionHeader that the later calls send back, SetExecutionParameters takes the
// report's parameter values, and Render writes the report (its title and parameter values) in the
// plainest form of the format asked for: HTML4.0, MHTML, CSV, XML or PDF. Anything else, an
// unknown report or parameter, or a parameter left without a value answers a SOAP fault.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

namespace ReportingServiceStub
{
    /// <summary>
    /// Only LoadReport, SetExecutionParameters and Render are served; the report server's other
    /// execution methods are absent here.
    /// </summary>
    [WebService(Namespace = Ns)]
    [WebServiceBinding(Name = "ReportExecutionServiceSoap", Namespace = Ns)]
    public class ReportExecutionService : WebService
    {
        public const string Ns = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices";

        /// <summary>
        /// Executions stay in this process-wide table for as long as the application runs, where a
        /// report server ends a session after its timeout.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Execution> Executions = new ConcurrentDictionary<string, Execution>();

        public ExecutionHeader ExecutionHeaderValue;

        [WebMethod]
        [SoapHeader("ExecutionHeaderValue", Direction = SoapHeaderDirection.Out)]
        [SoapDocumentMethod(Ns + "/LoadReport", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("executionInfo")]
        public ExecutionInfo LoadReport(string Report, string HistoryID)
        {
            // HistoryID is ignored: the report always comes from its XML file, where a report
            // server would open the named history snapshot.
            string file = Report == null || Report.Contains("..") ? null
                : Path.Combine(Server.MapPath("~/Reports"), Report.Trim('/') + ".xml");
            if (file == null || !File.Exists(file))
                throw Fault("The item '" + Report + "' cannot be found.");
            var definition = new XmlDocument();
            definition.Load(file);
            var execution = new Execution { ReportPath = Report, Title = definition.DocumentElement.GetAttribute("Title") };
            foreach (XmlElement parameter in definition.SelectNodes("/Report/Parameter"))
                execution.Values.Add(parameter.GetAttribute("Name"), parameter.HasAttribute("Default") ? parameter.GetAttribute("Default") : null);
            string id = Guid.NewGuid().ToString("N");
            Executions[id] = execution;
            ExecutionHeaderValue = new ExecutionHeader { ExecutionID = id };
            return new ExecutionInfo { ExecutionID = id, ReportPath = Report };
        }

        [WebMethod]
        [SoapHeader("ExecutionHeaderValue")]
        [SoapDocumentMethod(Ns + "/SetExecutionParameters", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("executionInfo")]
        public ExecutionInfo SetExecutionParameters(ParameterValue[] Parameters, string ParameterLanguage)
        {
            Execution execution = Current();
            foreach (ParameterValue parameter in Parameters ?? new ParameterValue[0])
            {
                if (!execution.Values.ContainsKey(parameter.Name))
                    throw Fault("The report parameter '" + parameter.Name + "' does not exist in the report '" + execution.ReportPath + "'.");
                // A repeated name keeps only its last value, where a report server takes repeated
                // names as the values of a multi-value parameter; ParameterLanguage is ignored.
                execution.Values[parameter.Name] = parameter.Value;
            }
            return new ExecutionInfo { ExecutionID = ExecutionHeaderValue.ExecutionID, ReportPath = execution.ReportPath };
        }

        [WebMethod]
        [SoapHeader("ExecutionHeaderValue")]
        [SoapDocumentMethod(Ns + "/Render", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("Result", DataType = "base64Binary")]
        public byte[] Render(string Format, string DeviceInfo, out string Extension, out string MimeType, out string Encoding, out Warning[] Warnings, out string[] StreamIds)
        {
            // DeviceInfo is ignored, so device settings such as an HTML fragment or a page size
            // change nothing.
            Execution execution = Current();
            foreach (KeyValuePair<string, string> value in execution.Values)
            {
                if (value.Value == null)
                    throw Fault("The parameter '" + value.Key + "' of the report '" + execution.ReportPath + "' is missing a value.");
            }
            Encoding = null;
            Warnings = new Warning[0];
            StreamIds = new string[0];
            switch ((Format ?? "").ToUpperInvariant())
            {
                case "HTML4.0":
                    Extension = "htm";
                    MimeType = "text/html";
                    return System.Text.Encoding.UTF8.GetBytes(Html(execution));
                case "MHTML":
                    Extension = "mht";
                    MimeType = "multipart/related";
                    return System.Text.Encoding.ASCII.GetBytes("MIME-Version: 1.0\r\nContent-Type: multipart/related; boundary=\"report\"; type=\"text/html\"\r\n\r\n--report\r\n"
                        + "Content-Type: text/html; charset=utf-8\r\nContent-Transfer-Encoding: base64\r\n\r\n"
                        + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Html(execution)), Base64FormattingOptions.InsertLineBreaks) + "\r\n--report--\r\n");
                case "CSV":
                    Extension = "csv";
                    MimeType = "text/csv";
                    var csv = new StringBuilder("Parameter,Value\r\n");
                    foreach (KeyValuePair<string, string> value in execution.Values)
                        csv.Append(CsvField(value.Key)).Append(',').Append(CsvField(value.Value)).Append("\r\n");
                    return System.Text.Encoding.UTF8.GetBytes(csv.ToString());
                case "XML":
                    Extension = "xml";
                    MimeType = "text/xml";
                    var xml = new XmlDocument();
                    XmlElement report = (XmlElement)xml.AppendChild(xml.CreateElement("Report"));
                    report.SetAttribute("Name", execution.ReportPath);
                    report.SetAttribute("Title", execution.Title);
                    foreach (KeyValuePair<string, string> value in execution.Values)
                    {
                        XmlElement parameter = (XmlElement)report.AppendChild(xml.CreateElement("Parameter"));
                        parameter.SetAttribute("Name", value.Key);
                        parameter.SetAttribute("Value", value.Value);
                    }
                    return System.Text.Encoding.UTF8.GetBytes(xml.OuterXml);
                case "PDF":
                    Extension = "pdf";
                    MimeType = "application/pdf";
                    return Pdf(execution);
                default:
                    throw Fault("The rendering extension '" + Format + "' is not available.");
            }
        }

        private Execution Current()
        {
            Execution execution;
            if (ExecutionHeaderValue == null || ExecutionHeaderValue.ExecutionID == null || !Executions.TryGetValue(ExecutionHeaderValue.ExecutionID, out execution))
                throw Fault("No report has been loaded for this execution.");
            return execution;
        }

        /// <summary>
        /// Faults carry only a message and the client fault code, with no detail element holding an
        /// rs error code as a report server sends.
        /// </summary>
        private static SoapException Fault(string message)
        {
            return new SoapException(message, SoapException.ClientFaultCode);
        }

        private static string Html(Execution execution)
        {
            var html = new StringBuilder("<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>" + Encode(execution.Title) + "</title></head>\n<body><h1>"
                + Encode(execution.Title) + "</h1>\n<table><tr><th>Parameter</th><th>Value</th></tr>\n");
            foreach (KeyValuePair<string, string> value in execution.Values)
                html.Append("<tr><td>").Append(Encode(value.Key)).Append("</td><td>").Append(Encode(value.Value)).Append("</td></tr>\n");
            return html.Append("</table></body></html>\n").ToString();
        }

        private static string Encode(string text)
        {
            return System.Net.WebUtility.HtmlEncode(text);
        }

        private static string CsvField(string text)
        {
            return "\"" + text.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>One A4 page in Helvetica: the title, then a line "name: value" for each parameter.</summary>
        private static byte[] Pdf(Execution execution)
        {
            var text = new StringBuilder("BT /F1 12 Tf 50 800 Td 16 TL " + PdfString(execution.Title) + " Tj");
            foreach (KeyValuePair<string, string> value in execution.Values)
                text.Append(" T* ").Append(PdfString(value.Key + ": " + value.Value)).Append(" Tj");
            text.Append(" ET");
            string[] objects =
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Length " + text.Length + " >>\nstream\n" + text + "\nendstream",
            };
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Length; i++)
            {
                offsets.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 ").Append(objects.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int offset in offsets)
                pdf.Append(offset.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objects.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return System.Text.Encoding.ASCII.GetBytes(pdf.ToString());
        }

        /// <summary>A PDF literal string of printable ASCII; other characters become '?'.</summary>
        private static string PdfString(string text)
        {
            var result = new StringBuilder("(");
            foreach (char c in text)
            {
                if (c == '(' || c == ')' || c == '\\')
                    result.Append('\\').Append(c);
                else
                    result.Append(c >= ' ' && c < 127 ? c : '?');
            }
            return result.Append(')').ToString();
        }

        private sealed class Execution
        {
            public string ReportPath;
            public string Title;
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        }
    }

    [XmlRoot(Namespace = ReportExecutionService.Ns, IsNullable = false)]
    public class ExecutionHeader : SoapHeader
    {
        public string ExecutionID;
    }

    /// <summary>
    /// Only two of the report server's ExecutionInfo fields are declared; its parameter list, page
    /// count and the rest are not sent.
    /// </summary>
    public class ExecutionInfo
    {
        public string ExecutionID;
        public string ReportPath;
    }

    /// <summary>
    /// The report server's ParameterValue also has a Label, which is not declared here, so a label
    /// that is sent is dropped.
    /// </summary>
    public class ParameterValue
    {
        public string Name;
        public string Value;
    }

    /// <summary>
    /// The ObjectName and ObjectType fields of the report server's Warning are not declared, and
    /// Render always sends an empty array.
    /// </summary>
    public class Warning
    {
        public string Code;
        public string Severity;
        public string Message;
    }
}
