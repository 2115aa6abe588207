using System;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace Aras.IOM
{
	/// <summary>Makes Items on a connection and sends AML through it.</summary>
	public class Innovator
	{
		private readonly IServerConnection serverConnection;

		public Innovator(IServerConnection serverConnection)
		{
			if (serverConnection == null)
				throw new ArgumentNullException("serverConnection");
			this.serverConnection = serverConnection;
		}

		public Item newItem()
		{
			return newItem(null, null);
		}

		public Item newItem(string itemTypeName)
		{
			return newItem(itemTypeName, null);
		}

		/// <summary>A new Item node with the given type and action (each left out when null).</summary>
		public Item newItem(string itemTypeName, string action)
		{
			var item = new Item(serverConnection);
			item.dom.LoadXml("<Item/>");
			item.node = item.dom.DocumentElement;
			if (itemTypeName != null)
				item.setAttribute("type", itemTypeName);
			if (action != null)
				item.setAction(action);
			return item;
		}

		public Item applyAML(string AML)
		{
			XmlDocument inDom = Item.CreateXmlDocument();
			inDom.LoadXml(AML);
			XmlDocument outDom = Item.CreateXmlDocument();
			serverConnection.CallAction("ApplyAML", inDom, outDom);
			return Item.FromResponse(serverConnection, outDom);
		}

		public string getUserID()
		{
			return serverConnection.getUserID();
		}

		public I18NSessionContext getI18NSessionContext()
		{
			return new I18NSessionContext(serverConnection);
		}

		/// <summary>
		/// Consumes a feature licence through the connection's licence service and returns the
		/// licence id.
		/// </summary>
		public string ConsumeLicense(string featureName)
		{
			var connection = serverConnection as ServerConnectionBase;
			if (connection == null)
				throw new NotSupportedException("The connection gives no license manager service.");
			return connection.GetLicenseManagerWebServiceInternal().ConsumeLicense(featureName);
		}

		/// <summary>The MD5 hash of the UTF-8 bytes of val, as 32 lower-case hex digits.</summary>
		public static string ScalcMD5(string val)
		{
			if (val == null)
				throw new ArgumentNullException("val");
			using (var md5 = MD5.Create())
			{
				byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(val));
				var result = new StringBuilder(32);
				foreach (byte b in hash)
					result.Append(b.ToString("x2", System.Globalization.CultureInfo.InvariantCulture));
				return result.ToString();
			}
		}
	}
}
