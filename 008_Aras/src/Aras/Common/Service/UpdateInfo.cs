using System.IO;
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Common.Service
{
	/// <summary>
	/// The class implements serializer and deserializer for Update service  
	/// </summary>
	[XmlType(Namespace = "http://www.aras.com/Notifications")]
	[System.SerializableAttribute()]
	public class UpdateInfo
	{
		private static XmlSerializer serializer = new XmlSerializer(typeof(UpdateInfo));
		private string p_Content;
		private string p_Signature;

		[SuppressMessage("Microsoft.Naming", "CA1709")]
		public string content
		{
			set { p_Content = value;  }

			get { return p_Content; }
		}

		[SuppressMessage("Microsoft.Naming", "CA1709")]
		public string signature
		{
			set { p_Signature = value; }

			get { return p_Signature; }
		}

		#region Internal Methods

		/// <summary>
		///  Deserializes XML to UpdateInfo object
		/// </summary>
		/// <param name="xml">
		///  xml code in string format
		/// </param>
		/// <returns>
		///  UpdateInfo
		/// </returns>
		internal static UpdateInfo Deserialize(string xml)
		{
			using (StringReader streamReader = new StringReader(xml))
			{
				return (UpdateInfo)serializer.Deserialize(streamReader);
			}
		}

		#endregion
	}
}
