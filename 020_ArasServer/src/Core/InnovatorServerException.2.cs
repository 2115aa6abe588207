using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// The Innovator exception class.  The exception is based off of the SOAP 1.1 specification
	///	for a Fault element.
	/// </summary>    
	[Serializable()]
	public partial class InnovatorServerException : System.Exception
	{
		#region Member Declaration
		/// <summary>
		/// Read once when the type loads, so every instance reports the same machine name.
		/// </summary>
		private static string _machineName = System.Environment.MachineName;     
		private XmlQualifiedName _faultCode;
		#endregion

		#region Properties
		public static string MachineName
		{
			get { return _machineName;  }
		}
		public XmlQualifiedName FaultCode
		{
			get 
			{	
				return _faultCode;
			}
			set
			{
				this._faultCode = value;
			}
		}     
		#endregion

		#region Constructors
		/// <summary>
		/// FaultCode and detail stay null with this constructor and the one-string one, and both
		/// GetObjectData and ToSoapFault read FaultCode members.
		/// </summary>
		public InnovatorServerException() : base() { }

		public InnovatorServerException(string message) : base(message)
		{
		}

		public InnovatorServerException(XmlQualifiedName code, string message) : base(message) 
		{
			this._faultCode = code;
		}

		public InnovatorServerException(XmlQualifiedName code, string message, IExceptionDetail detail) : base(message) 
		{
			this._faultCode = code;
			this._detail = detail;
		}

		public InnovatorServerException(XmlQualifiedName code, string message, IExceptionDetail detail, Exception innerException) : base(message, innerException) 
		{
			this._faultCode = code;
			this._detail    = detail;
		}
		#endregion

		#region Public Methods
		/// <summary>
		/// Serializes the fault code as namespace and name separately, plus the detail object,
		/// after the base exception data.
		/// </summary>
		[System.Security.SecurityCritical] 
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData (info, context);
			info.AddValue("faultCodeNs", _faultCode.Namespace);
			info.AddValue("faultCodeName", _faultCode.Name);
			info.AddValue("detail", _detail);
		}

		/// <summary>
		/// faultDom must have a Fault root holding faultcode, faultstring and detail children; a
		/// missing child makes the indexer return null and the cast assignment throw.
		/// </summary>
		public virtual void ToSoapFault(XmlDocument faultDom)
		{
			XmlElement faultElement = faultDom.DocumentElement;
			// Only the root element's local name is checked, so any namespace prefix is accepted.
			if (faultElement == null || faultElement.LocalName != "Fault")
				throw new ArgumentException("Fault Element is wrong;", "faultDom");
			((XmlElement) faultElement.SelectNodes("faultcode")[0]).InnerText   = _faultCode.Name;
			((XmlElement) faultElement.SelectNodes("faultstring")[0]).InnerText = Message;
			((XmlElement) faultElement.SelectNodes("detail")[0]).InnerText      = _detail.ToXmlString(); 
		}

		#endregion
	}
}
