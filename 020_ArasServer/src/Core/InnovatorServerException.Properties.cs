using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// The Innovator exception class.  The exception is based off of the SOAP 1.1 specification
	///	for a Fault element.
	/// </summary>    
	public partial class InnovatorServerException : System.Exception
	{
		#region Member Declaration
		/// <summary>
		/// Read once when the type loads, so every instance reports the same machine name.
		/// </summary>
		private static string _machineName = System.Environment.MachineName;     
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
				return _faultcode;
			}
			set
			{
				this._faultcode = value;
			}
		}     
		#endregion
	}
}
