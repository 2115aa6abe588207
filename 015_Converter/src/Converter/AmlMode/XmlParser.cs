/*
 * Acts as the lexer for the AML grammars: it loads the text into an XmlDocument and turns the node
 * stream into a flat list of open_tag, attribute, empty, xml_value, whitespace and close_tag
 * tokens. Self-closing elements get a close_tag straight after their attributes, so the grammar
 * sees the same shape as for an explicit end tag. Node types outside the switch produce no token.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;
using Aras.Client.Controls;

namespace Converter.AmlMode
{
	internal class XmlParser : ILexicalAnalyzer
	{
		private List<Token> tokens = new List<Token>();

		private List<Token> Parse(string xmlData)
		{
			XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
			try
			{
				// Keeps whitespace nodes so they reach the reader and become whitespace tokens.
				doc.PreserveWhitespace = true;
				doc.LoadXml(xmlData);
			}
			catch (XmlException exc)
			{
				Console.WriteLine(exc.Message);
				Console.WriteLine(exc.StackTrace);
				throw;
			}

			
			XPathNavigator nav = doc.CreateNavigator();
			XmlReader reader = nav.ReadSubtree();

			// The same list is cleared and returned on every call, so each Analyze overwrites the
			// earlier result. Because the clear follows LoadXml, malformed input leaves the old
			// tokens in place.
			tokens.Clear();
			while (reader.Read())
			{
				switch (reader.NodeType)
				{
					case XmlNodeType.Element:
						{
							// Read before MoveToAttribute, which moves the reader off the element.
							bool isEmpty = reader.IsEmptyElement;

							Token token = new Token("open_tag", "");
							token.Text = reader.Name;
							tokens.Add(token);

							for (int i = 0; i < reader.AttributeCount; i++)
							{
								reader.MoveToAttribute(i);
								Token attribute = new Token("attribute", "");
								// Written as name=value, which the reduce handlers later split on
								// '='.
								attribute.Text = reader.Name + "=" + reader.Value;
								tokens.Add(attribute);
							}

							if (reader.AttributeCount == 0)
							{
								Token emptyAttributes = new Token("empty", "");
								tokens.Add(emptyAttributes);
							}

							if (isEmpty)
							{
								Token close_tag = new Token("close_tag", "");
								close_tag.Text = token.Text;
								tokens.Add(close_tag);
							}
							break;
						}
					case XmlNodeType.Text:
						{
							Token value = new Token("xml_value", "");
							value.Text = reader.Value;
							tokens.Add(value);
						} break;
					case XmlNodeType.Whitespace:
						{
							Token value = new Token("whitespace", "");
							value.Text = reader.Value;
							tokens.Add(value);
						} break;
					case XmlNodeType.EndElement:
						{
							Token close_tag = new Token("close_tag", "");
							close_tag.Text = reader.Name;
							tokens.Add(close_tag);
						} break;
					case XmlNodeType.Attribute:
						break;
					case XmlNodeType.SignificantWhitespace:
						break;
				}
			}
			return tokens;
		}


		#region ILexicalAnalyzer Members

		public List<Token> Analyze(string chain)
		{
			return Parse(chain);
		}

		public List<Token> Tokens
		{
			get { return tokens; }
		}

		#endregion
	}
}
