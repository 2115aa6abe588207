/*
 * Holds a content string and its base64 signature as an XML-serializable pair. It is parsed from
 * XML text by one shared XmlSerializer, and RSACryptoHelper.Verify checks the signature against
 * the content.
 */
using System.Xml.Serialization;
using System.IO;
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Common.Service
{
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.aras.com/Notifications")]
    [Serializable]
    public class UpdateInfo
    {
        private string p_Content;
        private string p_Signature;

        /// <summary>
        /// This serializer is built once and shared by every Deserialize call.
        /// </summary>
        private static XmlSerializer serializer = new XmlSerializer(typeof(UpdateInfo));

        /// <remarks/>
        [SuppressMessage("Microsoft.Naming", "CA1709")]
        public string content
        {
            get
            {
                return this.p_Content;
            }
            set
            {
                this.p_Content = value;
            }
        }

        /// <remarks/>
        [SuppressMessage("Microsoft.Naming", "CA1709")]
        public string signature
        {
            get
            {
                return this.p_Signature;
            }
            set
            {
                this.p_Signature = value;
            }
        }

        /// <summary>
        /// The root element must be the one XmlSerializer expects for this type, in the namespace
        /// set on the class; otherwise Deserialize throws InvalidOperationException.
        /// </summary>
        internal static UpdateInfo Deserialize(string xml)
        {
            using (StringReader reader = new StringReader(xml))
            {
                var result = (UpdateInfo)serializer.Deserialize(reader);
                return result;
            }
        }
    }
}
