/*
 * Supplies SOAP fault codes as XmlQualifiedName values, most in the SOAP-ENV namespace; each
 * property builds a new instance on every access.
 */
using System.Xml;

namespace Aras.Server.Core
{
	class FaultCodes
	{
        /// <summary>
        /// Private constructor prevents instances; all members are static.
        /// </summary>
        private FaultCodes()
        {
        }

		internal static XmlQualifiedName Authenticate_SessionTimeout
		{
			get
			{
				return new XmlQualifiedName("Server.Authentication.SessionTimeout", "SOAP-ENV");
			}
		}

        internal static XmlQualifiedName DeleteItem_ItemIsUsed
        {
            get
            {
                return new XmlQualifiedName("Server.DeleteItem.ItemIsUsed", "SOAP-ENV");
            }
        }

        internal static XmlQualifiedName GetItem_NoItemsFound
        {
            get
            {
                // Unlike the others, this code is the bare name "0" with no namespace.
                return new XmlQualifiedName("0");
            }
        }

        internal static XmlQualifiedName Permission_NoPermissionsForActionFound
        {
            get
            {
                return new XmlQualifiedName("Server.Permission.NoPermissionsForActionFound", "SOAP-ENV");
            }
        }

        internal static XmlQualifiedName Aras_GeneralServerFault
        {
            get
            {
                return new XmlQualifiedName("Server", "SOAP-ENV");
            }
        }
    }
}
