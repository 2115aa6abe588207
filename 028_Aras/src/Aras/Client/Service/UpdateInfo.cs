using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;
using System.ComponentModel;


namespace Aras.Client.Service
{
	[GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
	[SerializableAttribute()]
	[DebuggerStepThroughAttribute()]
	[DesignerCategoryAttribute("code")]
	[XmlType(Namespace = "http://www.aras.com/Notifications")]
	public partial class UpdateInfo
	{

		private string contentField;

		private string signatureField;

		/// <remarks/>
		public string content
		{
			get
			{
				return this.contentField;
			}
			set
			{
				this.contentField = value;
			}
		}

		/// <remarks/>
		public string signature
		{
			get
			{
				return this.signatureField;
			}
			set
			{
				this.signatureField = value;
			}
		}
	}
}
