/*
 * Holds the signed-in user's name, password, database, server connection and session context in
 * one lazily created shared instance that is visible to COM. Init stores these values and then
 * publishes the text direction of the session language in the app-domain data slot "Direction",
 * looking it up from the server's Language items.
 */
using Aras.IOM;
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    // Class should be defined as ComVisible inorder to be visible through type library
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class InnovatorUser : IInnovatorUserComIncoming
    {
		/// <summary>
		/// Created on the first read of Current and reused afterwards. Nothing here replaces it.
		/// </summary>
		static InnovatorUser _current;

        public static InnovatorUser Current
        {
			get { return _current ?? (_current = new InnovatorUser()); }
        }

        public string UserName
        {
            get;
            set;
        }
    
        public string Password
        {
            get;
            set;
        }
    
        public string DatabaseName
        {
            get;
            set;
        }

		public IServerConnection ISConnection
		{
			get;
			set;
		}

		public I18NSessionContext SessionContext
        {
            get;
            set;
        }

        public void Init(string userName, string password, string dbName, IServerConnection connection, I18NSessionContext context)
        { 
            try
            {
                this.UserName = userName;
                this.Password = password;
                this.DatabaseName = dbName;
                this.ISConnection = connection;
                this.SessionContext = context;
                // Runs after ISConnection and SessionContext are assigned, because
                // GetLanguageDirection queries through ISConnection. A null SessionContext throws
                // here, and the exception is reported and rethrown with the properties already
                // set.
                AppDomain.CurrentDomain.SetData("Direction", GetLanguageDirection(this.SessionContext.GetLanguageCode()));

            }
            catch (Exception ex)
            {
                Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        private string GetLanguageDirection(string languageCode)
        {
            // Stays "ltr" when there is no connection, no matching Language item, or an empty
            // direction.
            string direction = "ltr";
            if (ISConnection == null)
            {
                return direction;
            }

            ArasXmlDocument langDoc = new ArasXmlDocument();
            // Fetches every Language item with its direction in one ApplyItem call, then picks the
            // one whose code matches.
            langDoc.LoadXml("<Item type='Language' action='get' select='code,name,suffix,collation,direction'/>");
            ArasXmlDocument supportedLangs = new ArasXmlDocument();
            ISConnection.CallAction("ApplyItem", langDoc, supportedLangs);
            // Example: for code "xx" the path selects the Result Item of type Language whose code
            // child is "xx". If that item's direction is "rtl", "rtl" is returned.
            MSXML2.IXMLDOMNode node = supportedLangs.SelectSingleNode("//Result/Item[@type='Language' and code='" + languageCode + "']");
            if (node != null)
            {
                // A matching Item without a direction child keeps the default.
                MSXML2.IXMLDOMNode directionNode = node.SelectSingleNode("direction");
                string directionTemp = directionNode != null ? directionNode.InnerText : null;
                if (!string.IsNullOrEmpty(directionTemp))
                {
                    direction = directionTemp;
                }
            }

            return direction;
        }
    }    
}
