/*
 * Holds update-notice data (availability flag, URL, CSS, last update time, check interval and
 * per-language messages) and converts it from and to an XML document whose root is Update.
 * LoadFromXml fills the fields from such XML, and SerializeToDom writes them back, including
 * Interval. Merge overlays a newer instance onto this one, replacing the scalar fields and
 * upserting messages by language.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Web;
using System.Xml;
using System.Xml.XPath;

namespace Aras.Server.Core
{
	internal class UpdateInfoContent
	{
		private bool p_UpdateAvailable;
		private int p_Interval = 24;
		private DateTime p_DateTime;
		private string p_Url;
		private string p_Css;

		/// <summary>
		/// Keyed by the message language taken from xml:lang; Dictionary.Add throws if LoadFromXml
		/// meets a second message with the same language.
		/// </summary>
		private Dictionary<string, Message> p_MessageCollection = new Dictionary<string, Message>();

		public struct Message
		{
			public string Language;
			public string Text;
			public string Title;
		}

		public bool UpdateAvailable
		{
			get { return p_UpdateAvailable; }
			set { p_UpdateAvailable = value; }
		}

		public int Interval
		{
			get { return p_Interval; }
			set
			{
				// Negative values are clamped, e.g. -5 becomes 0, so zero hours is the smallest
				// stored interval.
				if (value < 0)
				{
					p_Interval = 0;
				}
				else
				{
					p_Interval = value;
				}
			}
		}

		public string Url
		{
			get { return p_Url; }
			set { p_Url = value; }
		}

		public string Css
		{
			get { return p_Css; }
			set { p_Css = value; }
		}

		public Dictionary<string, Message> Messages
		{
			get { return p_MessageCollection; }
		}

		public DateTime LatestUpdateTime
		{
			get { return p_DateTime; }
			set { p_DateTime = value; }
		}

		internal bool LoadFromXml(string xmlStr)
		{
			if (string.IsNullOrEmpty(xmlStr))
			{
				return false;
			}

			XmlDocument xmlPsContent = XML.CreateNewXMLDocument();

			try
			{
				xmlPsContent.LoadXml(xmlStr);
			}
			catch (XmlException)
			{
				return false;
			}

			XPathNavigator xmlNavPsContent = xmlPsContent.CreateNavigator();
			xmlNavPsContent.MoveToChild("Update", String.Empty);

			string available = xmlNavPsContent.GetAttribute("available", String.Empty);
			// A missing attribute leaves the current value untouched; an unparsable one such as
			// "yes" sets it to false.
			if (!string.IsNullOrEmpty(available) && !Boolean.TryParse(available, out p_UpdateAvailable))
			{
				p_UpdateAvailable = false;
			}

			if (xmlNavPsContent.MoveToChild("LatestUpdateTime", String.Empty))
			{
				if (!DateTime.TryParse(xmlNavPsContent.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out p_DateTime))
				{
					p_DateTime = DateTime.MinValue;
				}
				// Returning to Update is needed so the Message, CSS and URL lookups below run
				// relative to the root.
				xmlNavPsContent.MoveToParent();
			}

			XPathNodeIterator iter = xmlNavPsContent.Select("Message");
			while (iter.MoveNext())
			{
				Message message = new Message();
				message.Language = iter.Current.GetAttribute("lang", iter.Current.GetNamespace("xml"));
				message.Text = iter.Current.SelectSingleNode("Text").Value;
				message.Title = iter.Current.SelectSingleNode("Title").Value;
				p_MessageCollection.Add(message.Language, message);
			}

			if (xmlNavPsContent.MoveToChild("CSS", String.Empty))
			{
				p_Css = xmlNavPsContent.Value;
				// Back to Update so URL is searched among Update's children.
				xmlNavPsContent.MoveToParent();
			}

			if (xmlNavPsContent.MoveToChild("URL", String.Empty))
			{
				p_Url = xmlNavPsContent.Value;
			}

			// Interval is never read from the XML; it keeps its current value, which callers may
			// set afterwards.
			return true;
		}

		internal XmlDocument SerializeToDom()
		{
			XmlDocument Outdom = XML.CreateNewXMLDocument();

			XPathNavigator xmlNav = Outdom.CreateNavigator();

			xmlNav.AppendChildElement(String.Empty, "Update", String.Empty, string.Empty);
			xmlNav.MoveToChild("Update", String.Empty);
			xmlNav.CreateAttribute(String.Empty, "available", String.Empty, UpdateAvailable.ToString());

			xmlNav.AppendChildElement(String.Empty, "URL", String.Empty, Url);
			xmlNav.AppendChildElement(String.Empty, "CSS", String.Empty, Css);
			xmlNav.AppendChildElement(String.Empty, "LatestUpdateTime", String.Empty,
				LatestUpdateTime.ToString(CultureInfo.InvariantCulture));
			xmlNav.AppendChildElement(String.Empty, "Interval", String.Empty,
				Interval.ToString(CultureInfo.InvariantCulture));

			foreach (KeyValuePair<string, Message> keyVal in Messages)
			{
				Message message = keyVal.Value;
				XmlElement xMessage = Outdom.CreateElement("Message");
				XPathNavigator xmlNavMessage = xMessage.CreateNavigator();
				// The xml prefix is resolved through the navigator so the attribute lands in the
				// reserved XML namespace, matching the lang lookup in LoadFromXml.
				xmlNavMessage.CreateAttribute("xml", "lang", xmlNav.GetNamespace("xml"), message.Language);
				xmlNavMessage.AppendChildElement(String.Empty, "Text", String.Empty, message.Text);
				xmlNavMessage.AppendChildElement(String.Empty, "Title", String.Empty, message.Title);
				xmlNav.AppendChild(xmlNavMessage);
			}

			return Outdom;
		}

		internal void Merge(UpdateInfoContent additional_version_data)
		{
			// Scalar fields are replaced even when the incoming values are null or false;
			// LatestUpdateTime and Interval are left as they are.
			Css = additional_version_data.Css;
			Url = additional_version_data.Url;
			UpdateAvailable = additional_version_data.UpdateAvailable;
			foreach (KeyValuePair<string, Message> keyVal in additional_version_data.Messages)
			{
				Message nm = keyVal.Value;
				Message pm;
				if (p_MessageCollection.TryGetValue(nm.Language, out pm))
				{
					pm.Text = nm.Text;
					pm.Title = nm.Title;
					// Message is a struct, so pm is a copy; writing it back is what makes the
					// updated Text and Title stick.
					p_MessageCollection[nm.Language] = pm;
				}
				else
				{
					p_MessageCollection.Add(nm.Language, nm);
				}
			}
		}
	}
}
