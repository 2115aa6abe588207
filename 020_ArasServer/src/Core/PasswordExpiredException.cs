/*
 * Signals an expired password with a fixed fault code. When written as a SOAP fault, it can add
 * the variables and method information it was built with as one XML string, and GetObjectData
 * stores both for serialization.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using Aras.Server.Core;

namespace Aras.Server.Core
{
	/// <summary>
	/// The PasswordExpiredException class.
	///	It is used when password was expired.
	/// </summary>    
	[Serializable()]
	public class PasswordExpiredException : InnovatorServerException
	{
		private VarInfo[] _variables;
		private MyMethodInfo _methodInfo;

		/// <summary>
		/// Always uses fault code Server.Authentication.PasswordIsExpired and the fixed text
		/// "Password is expired"; either argument may be null.
		/// </summary>
		internal PasswordExpiredException(VarInfo[] variables, MyMethodInfo methodInfo)
			: base(new XmlQualifiedName("Server.Authentication.PasswordIsExpired", "SOAP-ENV"), "Password is expired")
		{
			_variables = variables;
			_methodInfo = methodInfo;
		}

		#region Public Methods
		[System.Security.SecurityCritical]
		public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			base.GetObjectData(info, context);
			info.AddValue("variables", _variables);
			info.AddValue("methodInfo", _methodInfo);
		}

		public override void ToSoapFault(XmlDocument faultDom)
		{
			// The base writes the standard fault first, then the validation text is added to that
			// same document.
			base.ToSoapFault(faultDom);
			XmlDocument newElemDom = XML.CreateNewXMLDocument();
			String validationInfo = "";
			if (_variables != null)
			{
				for (var i = 0; i < _variables.Length; i++)
				{
					validationInfo += _variables[i].ToAml(newElemDom).OuterXml;
				}
			}
			if (_methodInfo != null)
			{
				validationInfo += _methodInfo.ToXmlElement(newElemDom).OuterXml;
			}
			// With both fields null, as after any public constructor, an empty string is still set
			// under password_validation_info.
			XML.SetMessage(faultDom, "password_validation_info", validationInfo);
		}
		#endregion
		public PasswordExpiredException()
		{
		}

		protected PasswordExpiredException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
			: base(info, context)
		{
		}

		public PasswordExpiredException(string message, System.Exception innerException)
			: base(message, innerException)
		{
		}

		public PasswordExpiredException(string message)
			: base(message)
		{
		}
	}
}
