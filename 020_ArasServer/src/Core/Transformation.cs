/*
 * Expands template text against an XML item in two stages. Stage 1 replaces each $[name] token
 * with a login name, alias, date, time or the value of a Variable item fetched through the
 * get-item proxy. The text can then be XML-escaped. Stage 2 turns each ${expr} token into an
 * xsl:value-of inside a text-output stylesheet whose template matches matchName, and runs that
 * stylesheet on the given element. Substitution runs this pipeline and, depending on the
 * substitution_error_continue operating parameter, either rethrows failures or returns a debugging
 * text.
 */
#pragma warning disable 1591 // disable warning missing xml-comments

namespace Aras.Server.Core
{
	using System;
	using System.Diagnostics.CodeAnalysis;
	using System.IO;
	using System.Text.RegularExpressions;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using System.Xml;
	using System.Xml.Schema;
	using System.Xml.Serialization;
	using System.Xml.XPath;

	using System.Xml.Xsl;
	using Aras.VisualBasic;
	using Aras.VisualBasic.CompilerServices;
	using Microsoft.VisualBasic;
	using File = System.IO.File;

	/// <summary>
	/// Class Transformation.
	/// </summary>
	public class Transformation : CCProxy, ITransformation
	{
		internal Transformation(CallContext callContext)
			: base(callContext)
		{
			// The services are copied from the call context once, so that both stages and the
			// error path use them without going back to the context.
			this.logger = callContext.Logger;
			this.getItem = callContext.GetItem;
			this.variables = callContext.Variables;
			this.utilities = callContext.Utilities;
			this.session = callContext.SessionII;
		}

		[System.Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		public string SubstitutionStage1(ref string body)
		{
			// The ref argument is handed on by value, so the caller's string is never reassigned;
			// the expanded text is only in the return value.
			return this.SubstitutionStage1Internal(body);
		}

		internal string SubstitutionStage1Internal(string body)
		{
			return Transformation.SubstitutionStage(ref body, this.stage1substfcn);
		}

		/// <summary>
		/// Resolves one $[...] token. Names are compared upper-cased, so "user" and "USER" are the
		/// same. A faulting query or a missing node gives "", so the token simply disappears; for
		/// example, "Hi $[user]" becomes "Hi " followed by the login name.
		/// </summary>
		private string stage1substfcn(string val)
		{
			string result = null;
			XmlDocument qry = XML.CreateNewXMLDocument();
			XmlDocument res = XML.CreateNewXMLDocument();
			XmlNode node = null;
			result = "";

			if (Strings.UCase(val) == "USER")
			{
				result = result + variables.GetLoginName();
			}
			else if (Strings.UCase(val) == "ALIAS")
			{
				// Looks up the current user's Alias item and takes the keyed_name of its related
				// item.
				qry.LoadXml("<Item type='Alias'><source_id>" + variables.GetUserID() + "</source_id></Item>");
				getItem.GetItemInternal(qry, res);
				node = null;
				if (XML.HasAnyFault(res) == false)
				{
					node = res.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type = 'Alias']/related_id/@keyed_name");
					if (node != null)
					{
						result = result + node.InnerText;
					}
				}
			}
			else if (Strings.UCase(val) == "DATE")
			{
				result = result + Conversions.ToString(DateAndTime.Today);
			}
			else if (Strings.UCase(val) == "TIME")
			{
				result = result + Conversions.ToString(DateAndTime.TimeOfDay);
			}
			else
			{
				// Any other name is escaped and looked up as a Variable item, whose value element
				// text is used.
				qry.LoadXml("<Item type='Variable' > <name>" + ExtensionMethods.EscapeXml(val) + "</name></Item>");
				getItem.GetItemInternal(qry, res);
				node = null;
				if (XML.HasAnyFault(res) == false)
				{
					node = (XmlElement)res.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Variable']/value");
					if (node != null)
					{
						result = result + node.InnerText;
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Regex indexes are 0-based but Mid is 1-based, hence the +1. Example: body "a$[x]b" has
		/// the match "$[x]" at index 1, so pos=2 and len=4. The loop copies Mid(body,1,1)="a", then
		/// passes token Mid("$[x]",3,1)="x" to fcn, and sets lastpos=6. Right(body,6-6+1) then
		/// appends "b", giving "a"+fcn("x")+"b".
		/// </summary>
		internal static string SubstitutionStage(ref string body, substvaluefcn fcn)
		{
			string result = null;
			string newbody;
			result = "";
			if (Strings.StrComp(body, "", CompareMethod.Binary) == 0)
			{
				return result;
			}

			Regex re = new Regex(@"\$\[([^]]*)]");
			newbody = "";
			int lastpos = 1;
			MatchCollection r;
			r = re.Matches(body);

			foreach (Match m in r)
			{
				int pos = m.Index + 1;
				int len = m.Length;

				string token = m.Value;

				newbody = newbody + Strings.Mid(body, lastpos, pos - lastpos);
				token = Strings.Mid(token, 3, len - 3);
				newbody = newbody + fcn(token);
				lastpos = pos + len;
			}

			newbody = newbody + Strings.Right(body, Strings.Len(Conversions.ToString(body)) - lastpos + 1);
			result = newbody;
			return result;
		}


		/// <summary>
		/// Works like SubstitutionStage, but the text between ${ and } is inserted unchanged as an
		/// XPath select expression. The literal text around the tokens becomes template content, so
		/// it must be well-formed XML after stage 1 and any escaping.
		/// </summary>
		private string SubstitutionStage2(ref string body, ref string matchName, ref XmlElement item)
		{
			string result = null;
			string newbody;

			string tpre = "<xsl:stylesheet xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:msxsl='urn:schemas-microsoft-com:xslt' xmlns:aras='http://www.aras.com' version='1.0'><xsl:output method='text'/><xsl:template match='" + matchName + "'>";
			string tpost = "</xsl:template></xsl:stylesheet>";
			result = "";

			if (Strings.StrComp(body, "", CompareMethod.Binary) == 0)
			{
				return result;
			}

			Regex re = new Regex(@"\$\{([^\}]*)}");
			int lastpos = 1;
			newbody = "";
			MatchCollection r;
			r = re.Matches(body);

			foreach (Match m in r)
			{
				int pos = m.Index + 1;
				int len = m.Length;

				string token = m.Value;

				newbody = newbody + Strings.Mid(body, lastpos, pos - lastpos);
				token = Strings.Mid(token, 3, len - 3);
				// Example: with matchName "Item", "Name: ${name}" produces a template that outputs
				// "Name: " and then the string value of the name child.
				newbody = newbody + "<xsl:value-of select='" + token + "' />";
				lastpos = pos + len;
			}


			newbody = newbody + Strings.Right(body, Strings.Len(Conversions.ToString(body)) - lastpos + 1);

			using (StringWriter writer =
				new StringWriter(System.Globalization.CultureInfo.InvariantCulture))
			{
				XslCompiledTransform transform = new XslCompiledTransform();
				try
				{
					using (StringReader inStream = new StringReader(tpre + newbody + tpost))
					{
						XmlTextReader reader = new XmlTextReader(inStream);
						// A null resolver stops the stylesheet reader from fetching external
						// resources while loading.
						reader.XmlResolver = null;
						transform.Load(reader, null, null);

						transform.Transform(item.CreateNavigator(), null, writer);
					}
				}
				catch (Exception ex)
				{
					// A load or transform error rolls back transactions through the utilities. The
					// return below yields "" only if that call returns.
					this.utilities.RollbackTransactionsAndThrowException("SubstitutionStage2:" + ex.Message);
					return result;
				}

				result = writer.ToString();
				transform = null;
			}


			return result;
		}


		/// <summary>
		/// Replaces the variable and item property tokens in the body.
		/// </summary>
		/// <param name="body">The body.</param>
		/// <param name="doEscape4Xml">if set to <c>true</c> the body is escaped for XML first.</param>
		/// <param name="matchName">Name of the match.</param>
		/// <param name="xmlDom">The XML DOM.</param>
		/// <returns>System.String.</returns>
		public string Substitution(string body, bool doEscape4Xml, string matchName, XmlElement xmlDom)
		{
			// xmlDom is rejected up front, because both the transform and the failure text read
			// it.
			if (xmlDom == null)
			{
				throw new ArgumentNullException("xmlDom");
			}

			// The parameter is read before any work, with "false" as the default; only the exact,
			// case-sensitive "true" turns on continue mode.
			string substitution_error_continue = Conversions.ToString(InnovatorApplication.GetOperatingParameter(this.session, "substitution_error_continue", "false"));
			string result, ex;
			try
			{
				result = Substitution1(body, ref doEscape4Xml, matchName, ref xmlDom);
			}
			catch (Exception pEx)
			{
				if (Strings.StrComp(substitution_error_continue, "true", CompareMethod.Binary) != 0)
				{
					throw;
				}
				else
				{
					ex = Aras.Server.Core.ApplyItemProxy.format_iome_exception(pEx, "Transformation.Substitution", "Kernel", false);
					this.logger.debuglog("Substitution Error", ex);
					// Instead of throwing, the caller gets markers, the formatted exception, the
					// original unexpanded body and the item XML.
					result = "***DEBUGGING***FAILURE***\r\n" + ex + "\r\n***********************************\r\n" + body + "\r\n***********************************\r\n" + xmlDom.OuterXml;
				}
			}


			return result;
		}

		private string Substitution1(string body, ref bool doEscape4xml, string matchName, ref XmlElement xmlDom)
		{
			
			this.logger.debuglog("Substitution matchName=" + matchName, body);
			this.logger.debuglog("xmldom", xmlDom);


			body = this.SubstitutionStage1Internal(body);
			this.logger.debuglog("Stage1", body);

			// Escaping happens after stage 1 and before stage 2, so the values inserted by stage 1
			// enter the stylesheet escaped like the rest of the body.
			if (doEscape4xml)
			{
				// Escaping after stage 1 also escapes the text inserted by stage 1, and it escapes
				// the ${...} token contents, which the stylesheet parser decodes again.
				body = ExtensionMethods.EscapeXml(body);
				this.logger.debuglog("Escape4XML", body);
			}

			body = this.SubstitutionStage2(ref body, ref matchName, ref xmlDom);
			this.logger.debuglog("Stage2", body);


			return body;
			
		}

		private ILogger logger;
		private IGetItemProxy getItem;
		private IVariables variables;
		private IUtilities utilities;
		private IInnovatorSession session;

		/// <summary>
		/// Maps a token name to its replacement text; stage1substfcn is the implementation passed
		/// for stage 1.
		/// </summary>
		internal delegate string substvaluefcn(string key);
	}
}
#pragma warning restore 1591 // restore warning missing xml-comments
