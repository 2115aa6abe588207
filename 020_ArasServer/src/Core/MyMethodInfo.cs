using System.Xml;
using Aras.IOME;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	/// <summary>
	/// Core returns all needed meta data in ApplyAML method 
	/// and the core knows, which server-methods have been modified in the AML.
	/// So only in this way the data  will be updated in cache.
	/// </summary>
	class MyMethodInfo
	{
		#region Internal Interface

		internal string Id;
		internal string Name;
		internal string MethodCode;

		internal MyMethodInfo(string id, string name, string methodCode)
		{
			this.Id = id;
			this.Name = name;
			this.MethodCode = methodCode;
		}

		/// <summary>
		/// Builds a Method Item. Name and method_code elements are written only when they are not
		/// null.
		/// </summary>
		internal XmlElement ToXmlElement(XmlDocument dom)
		{
			XmlElement result = dom.CreateElement("Item");
			result.SetAttribute("type", "Method");

			result.SetAttribute("id", Id);

			XmlNode child = null;
			if (Name != null)
			{
				child = result.AppendChild(dom.CreateElement("name"));
				child.InnerText= Name;
			}
			if (MethodCode != null)
			{
				child = result.AppendChild(dom.CreateElement("method_code"));
				child.InnerText = MethodCode;
			}
			return result;
		}

		#endregion Internal Interface
	}
}
