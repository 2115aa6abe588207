/*
 * Base tree node that holds a name, an XPath string, a parent link and a child list, which the AML
 * readers build and walk. Value is null here and assignments to it are ignored unless a subclass
 * overrides it.
 */
using System;
using System.Collections.Generic;

namespace Converter.AmlMode
{
	abstract class BaseXmlNode 
	{
		private BaseXmlNode parent;
		private string name;
		private string xPath;
		
		private List<BaseXmlNode> childs;
		#region ctor

		internal BaseXmlNode(string name)
		{
			this.name = name;
			childs = new List<BaseXmlNode>();
		}

		#endregion

		#region Helpers

		public string XPath
		{
			get { return xPath; }
			set { xPath = value; }
		}

		public List<BaseXmlNode> Childs
		{
			get { return childs; }
		}

		public BaseXmlNode Parent
		{
			get { return parent; }
			set { parent = value; }
		}
		
		public virtual string Name
		{
			get { return name; }
			set { name = value; }
		}
		

		public virtual string Value
		{
			get { return null; }
			set { return; }
		}
		#endregion
	}
}
