using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using Aras.IOM;

namespace Aras.ConversionFramework.Tests
{
	/// <summary>
	/// The test's server: answers each request with the AML of the first (match, answer) pair whose
	/// match occurs in the request, and a request that no pair matches with its own Items (as a
	/// lock, an update or a server method that returns the item it was given). An answer starting
	/// with "Fault:" is a SOAP fault with that message. Downloads copy the local file given for
	/// the File's id.
	/// </summary>
	internal sealed class AmlConnection : IServerConnection
	{
		private readonly (string Match, string Answer)[] answers;
		private readonly List<XmlElement> requests = new List<XmlElement>();
		internal readonly Dictionary<string, string> Files = new Dictionary<string, string>();

		internal AmlConnection(params (string Match, string Answer)[] answers)
		{
			this.answers = answers;
		}

		/// <summary>The requests sent, in order.</summary>
		internal List<XmlElement> Requests
		{
			get { lock (requests) return requests.ToList(); }
		}

		/// <summary>The Items sent, in order: the request Item, or each Item of an AML request.</summary>
		internal List<XmlElement> Items
		{
			get
			{
				return Requests.SelectMany(r => r.LocalName == "AML" ? r.ChildNodes.OfType<XmlElement>() : new[] { r }).ToList();
			}
		}

		/// <summary>"type:action" of each Item sent.</summary>
		internal List<string> Calls
		{
			get { return Items.Select(i => i.GetAttribute("type") + ":" + i.GetAttribute("action")).ToList(); }
		}

		public void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom)
		{
			XmlElement request = inDom.DocumentElement;
			lock (requests)
				requests.Add((XmlElement)request.CloneNode(true));
			string text = request.OuterXml;
			string answer = answers.Where(a => text.Contains(a.Match)).Select(a => a.Answer).FirstOrDefault()
				?? (request.LocalName == "AML" ? request.InnerXml : text);
			string body = answer.StartsWith("Fault:", StringComparison.Ordinal)
				? "<SOAP-ENV:Fault><faultcode>SOAP-ENV:Server</faultcode><faultstring>" + answer.Substring(6) + "</faultstring></SOAP-ENV:Fault>"
				: "<Result>" + answer + "</Result>";
			outDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" + body + "</SOAP-ENV:Body></SOAP-ENV:Envelope>");
		}

		public string getUserID()
		{
			return "U1";
		}

		public string GetDatabaseName()
		{
			return "Test";
		}

		public string GetValidateUserXmlResult()
		{
			return null;
		}

		public string getFileUrl(string fileId, UrlType type)
		{
			throw new NotSupportedException();
		}

		public void DownloadFile(Item fileItem, string fileName, bool overwrite)
		{
			System.IO.File.Copy(Files[fileItem.getID()], fileName, overwrite);
		}
	}
}
