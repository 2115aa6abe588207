/*
 * Declares a sealed, serializable InnovatorServerException subtype with a static Create that
 * formats its message from a criteria name and value.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// Exception when Relationship Type is not found.
	/// </summary>
	[Serializable()]
	public sealed class RelationshipTypeNotFoundException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.ItemTypeNotFoundException, not one named after this class, so
		/// clients matching fault codes see the same code as for that name.
		/// </summary>
		public RelationshipTypeNotFoundException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.ItemTypeNotFoundException", "SOAP-ENV"), faultMessage) { }
		internal static RelationshipTypeNotFoundException Create(ErrorLookup errLookup, string criteriaName, string criteriaValue)
		{
			// Takes the concrete ErrorLookup, unlike the factory's IErrorLookup.
			string message = errLookup.Lookup("Aras.Server.Core.RelationshipTypeNotFoundException", criteriaName, criteriaValue);
			return new RelationshipTypeNotFoundException(message);
		}

		public RelationshipTypeNotFoundException() : base()
		{
		}

		// This constructor is needed for serialization.
		private RelationshipTypeNotFoundException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}

		public RelationshipTypeNotFoundException(string message, Exception innerException) : base(message, innerException)
		{
		}
	}
}
