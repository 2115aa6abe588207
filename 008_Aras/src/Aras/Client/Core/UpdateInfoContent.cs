using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Reflection;
using System.Xml;
using System.Xml.XPath;
using Aras.Common.Service;

namespace Aras.Client.Core
{
    /// <summary>
    /// Represents a client update message.
    /// </summary>
    public struct Message
    {
        string p_Language;
        string P_Text;
        string p_Title;
        /// <summary>
        /// Gets or sets message language.
        /// </summary>
        public string Language
        {
            get
            {
                return this.p_Language;
            }

            set
            {
                this.p_Language = value;
            }
        }

        /// <summary>
        /// Gets or sets update message.
        /// </summary>
        public string Text
        {
            get
            {
                return this.P_Text;
            }

            set
            {
                this.P_Text = value; 
            }
        }

        /// <summary>
        /// Gets or sets update title.
        /// </summary>
        public string Title
        {
            get
            {
                return this.p_Title; 
            }

            set
            {
                this.p_Title = value;
            }
        }

        /// <summary>
        /// The hash code.
        /// </summary>
        /// <returns>an object hash code.</returns>
        public override int GetHashCode()
        {
            // Throws when any of the three strings is null, as in a default-constructed Message.
            return this.Title.GetHashCode() ^ this.Text.GetHashCode() ^ this.Language.GetHashCode();
        }

        /// <summary>
        /// Compares two objects. 
        /// </summary>
        /// <param name="obj">the second obect to compare.</param>
        /// <returns>true if the both objects are equal to each other.</returns>
        public override bool Equals(object obj)
        {
            // Throws InvalidCastException for a non-Message argument and NullReferenceException
            // for null instead of returning false.
            Message msg = (Message)obj;
            return this.Text == msg.Text && this.Language == msg.Language && this.Title == msg.Title;
        }

        /// <summary>
        /// Compares two objects. 
        /// </summary>
        /// <param name="objA">the first object to compare with</param>
        /// <param name="objB">the second object to compare with</param>
        /// <returns>true if two objects are equal to each other</returns>
        public static bool operator ==(Message objA, Message objB)
        {
            return Message.Equals(objA, objB);
        }

        /// <summary>
        /// Compares two objects. 
        /// </summary>
        /// <param name="objA">the first object to compare with</param>
        /// <param name="objB">the second object to compare with</param>
        /// <returns>true if two objects are not equal to each other</returns>
        public static bool operator !=(Message objA, Message objB)
        {
            return !Message.Equals(objA, objB);
        }
    }

	/// <summary>
    /// Represents a client update information.
	/// </summary>
	public class UpdateInfoContent
	{
        #region Private fileds

        private DateTime p_DateTime;
        private string p_Url;
        private string p_Css;
        private Version p_CurrentAvailableVersion;
        private Version p_CurrentServerVersion;
        private Dictionary<Version, bool> p_UpdateAvailableCollection = new Dictionary<Version, bool>();
        private Dictionary<string, Message> p_MessageCollection = new Dictionary<string, Message>();

        #endregion

        /// <summary>
        /// Initializes a new instance of UpdateInfoContent with the version of the executing assembly.
        /// </summary>
        public UpdateInfoContent()
        {
            p_CurrentServerVersion = Assembly.GetExecutingAssembly().GetName().Version;
        }

        /// <summary>
        /// Initializes a new instance of UpdateInfoContent with a given server version.
        /// </summary>
        /// <param name="serverVersion">the given server version</param>
        public UpdateInfoContent(Version serverVersion)
        {
            p_CurrentServerVersion = serverVersion;
        }

        /// <summary>
        /// Gets a collection of update availability flags by server version.
        /// </summary>
        public Dictionary<Version, bool> UpdateAvailableCollection
        {
            get
            {
                return p_UpdateAvailableCollection;
            }
        }

        /// <summary>
        /// Gets or sets switch URL for the client update.
        /// <remarks>
        /// Become available only when client update is available
        /// </remarks>
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1056")]
        public string Url
        {
            get
            {
                return this.p_Url;
            }

            set
            {
                this.p_Url = value;
            }
        }

        /// <summary>
        /// Gets or sets a stylesheet for update web-page.
        /// <remarks>
        /// Is in-use only when client update is available
        /// </remarks>
        /// </summary>
        public string Css
        {
            get
            {
                return this.p_Css;
            }

            set
            {
                this.p_Css = value;
            }
        }

        /// <summary>
        /// Gets or sets the current server version.
        /// </summary>
        public Version CurrentServerVersion
        {
            get
            {
                return p_CurrentServerVersion;
            }

            set
            {
                p_CurrentServerVersion = value;
            }
        }

        /// <summary>
        /// Gets or sets the version of the available upgrade.
        /// </summary>
        public Version CurrentAvailableVersion
        {
            get
            {
                return p_CurrentAvailableVersion;
            }

            set
            {
                p_CurrentAvailableVersion = value;
            }
        }

        /// <summary>
        /// Gets a collection of client update messages.
        /// </summary>
        public Dictionary<string, Message> Messages
        {
            get
            {
                return this.p_MessageCollection;
            }
        }

        /// <summary>
        /// Gets or sets latest update time.
        /// </summary>
        public DateTime LatestUpdateTime
        {
            get
            {
                return this.p_DateTime;
            }

            set
            {
                this.p_DateTime = value;
            }
        }

        #region public methods
        
        /// <summary>
        /// Loads client update information from server.
        /// </summary>
        /// <param name="update_info">client update data from server</param>
        internal void Load(UpdateInfo update_info)
        {
            XmlDocument newVersionInfo = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            newVersionInfo.LoadXml(update_info.content);
            XPathNavigator nav = newVersionInfo.CreateNavigator();

            nav.MoveToChild("Update", string.Empty);

            if (nav.MoveToChild("CurrentAvailableVersion", string.Empty))
            {
                // Throws when the element text is not a valid version string.
                this.p_CurrentAvailableVersion = new Version(nav.Value);
                nav.MoveToParent();
            }
            
            string isAvailable = nav.GetAttribute("available", string.Empty);
            if (!string.IsNullOrEmpty(isAvailable))
            {
                bool available = false;
                if (bool.TryParse(isAvailable, out available))
                {
                    // Add throws when this server version already has an entry.
                    this.p_UpdateAvailableCollection.Add(this.p_CurrentServerVersion, available);
                }
            }

            if (nav.MoveToChild("LatestUpdateTime", string.Empty))
            {
                // An unparsable time becomes DateTime.MinValue rather than failing the load.
                if (!DateTime.TryParse(nav.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out this.p_DateTime))
                {
                    this.p_DateTime = DateTime.MinValue;
                }

                nav.MoveToParent();
            }

            XPathNodeIterator firstParentSelection = nav.Select("Message");
            while (firstParentSelection.MoveNext())
            {
                Message msgStruct = new Message();
                msgStruct.Language = firstParentSelection.Current.GetAttribute("lang", firstParentSelection.Current.GetNamespace("xml"));
                // Text and Title child elements are required; a missing one throws a
                // NullReferenceException.
                msgStruct.Text = firstParentSelection.Current.SelectSingleNode("Text").Value;
                msgStruct.Title = firstParentSelection.Current.SelectSingleNode("Title").Value;

                // Messages are keyed by xml:lang; two messages in the same language make Add
                // throw.
                this.p_MessageCollection.Add(msgStruct.Language, msgStruct);
            }

            if (nav.MoveToChild("CSS", string.Empty))
            {
                this.p_Css = nav.Value;
                nav.MoveToParent();
            }

            if (nav.MoveToChild("URL", string.Empty))
            {
                // The navigator stays on URL, so nothing may be read after this step without
                // moving back to the parent.
                this.p_Url = nav.Value;
            }
        }

        /// <summary>
        /// Loads client update information from given xml-string.
        /// </summary>
        /// <param name="xml">xml-string containing client update information</param>
        internal void LoadFromXml(string xml)
        {
            if (xml == null)
            {
                return;
            }

            XmlDocument storedVersionInfo = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            storedVersionInfo.LoadXml(xml);
            XPathNavigator storedVersionNav = storedVersionInfo.CreateNavigator();

            // Child elements are looked up by moving to and back from each one, so each
            // MoveToParent keeps later lookups under "Update".
            storedVersionNav.MoveToChild("Update", string.Empty);

            XPathNodeIterator availableUpdateSelection = storedVersionNav.Select("UpdateAvailable");
            while (availableUpdateSelection.MoveNext())
            {
                // An entry without a server_version attribute makes the Version constructor throw,
                // even though SerializeToDom writes such entries for a null key.
                Version server_version = new Version(availableUpdateSelection.Current.GetAttribute("server_version", string.Empty));
                bool available = false;
                if (bool.TryParse(availableUpdateSelection.Current.Value, out available))
                {
                    // Entries whose value is not "True" or "False" are skipped; a repeated
                    // server_version makes Add throw.
                    this.UpdateAvailableCollection.Add(server_version, available);
                }
            }

            if (storedVersionNav.MoveToChild("LatestUpdateTime", string.Empty))
            {
                if (!DateTime.TryParse(storedVersionNav.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out this.p_DateTime))
                {
                    this.p_DateTime = DateTime.MinValue;
                }

                storedVersionNav.MoveToParent();
            }

            XPathNodeIterator firstParentSelection = storedVersionNav.Select("Message");
            while (firstParentSelection.MoveNext())
            {
                Message msgStruct = new Message();
                msgStruct.Language = firstParentSelection.Current.GetAttribute("lang", firstParentSelection.Current.GetNamespace("xml"));
                msgStruct.Text = firstParentSelection.Current.SelectSingleNode("Text").Value;
                msgStruct.Title = firstParentSelection.Current.SelectSingleNode("Title").Value;

                this.Messages.Add(msgStruct.Language, msgStruct);
            }

            if (storedVersionNav.MoveToChild("CSS", string.Empty))
            {
                this.Css = storedVersionNav.Value;
                storedVersionNav.MoveToParent();
            }

            if (storedVersionNav.MoveToChild("URL", string.Empty))
            {
                this.Url = storedVersionNav.Value;
                storedVersionNav.MoveToParent();
            }

            if (storedVersionNav.MoveToChild("CurrentAvailableVersion", string.Empty))
            {
                this.p_CurrentAvailableVersion = new Version(storedVersionNav.Value);
                storedVersionNav.MoveToParent();
            }
        }

        /// <summary>
        /// Serializes the UpdateInfoContent against current client update content.
        /// </summary>
        /// <returns>client update information as XmlDocument</returns>
        internal XmlDocument SerializeToDom()
        {
            XmlDocument updateDom = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            XPathNavigator updateNav = updateDom.CreateNavigator();
            updateNav.AppendChildElement(string.Empty, "Update", string.Empty, string.Empty);
            updateNav.MoveToChild("Update", string.Empty);

            updateNav.AppendChildElement(string.Empty, "URL", string.Empty, this.Url);
            updateNav.AppendChildElement(string.Empty, "CSS", string.Empty, this.Css);
            // Written with the invariant culture so the loaders can parse it back with the same
            // culture.
            updateNav.AppendChildElement(string.Empty, "LatestUpdateTime", string.Empty, this.LatestUpdateTime.ToString(CultureInfo.InvariantCulture));
            if (this.CurrentAvailableVersion != null)
            {
                updateNav.AppendChildElement(string.Empty, "CurrentAvailableVersion", string.Empty, this.CurrentAvailableVersion.ToString());
            }

            foreach (var updateAvailableKVP in this.UpdateAvailableCollection)
            {
                Version version = updateAvailableKVP.Key;
                XmlElement updElmnt = updateDom.CreateElement("UpdateAvailable");
                XPathNavigator updNav = updElmnt.CreateNavigator();

                if (version != null)
	            {
                    updNav.CreateAttribute(string.Empty, "server_version", string.Empty, version.ToString());
	            }
                updNav.SetValue(updateAvailableKVP.Value.ToString());

                updateNav.AppendChild(updNav);
            }

            foreach (var messageKVP in this.Messages)
            {
                Message msgStruct = messageKVP.Value;
                XmlElement msgElmnt = updateDom.CreateElement("Message");
                XPathNavigator msgNav = msgElmnt.CreateNavigator();

                // Written as xml:lang, the attribute the loaders read the language from.
                msgNav.CreateAttribute("xml", "lang", updateNav.GetNamespace("xml"), msgStruct.Language);
                msgNav.AppendChildElement(string.Empty, "Text", string.Empty, msgStruct.Text);
                msgNav.AppendChildElement(string.Empty, "Title", string.Empty, msgStruct.Title);

                updateNav.AppendChild(msgNav);
            }
            
            return updateDom;
        }

        /// <summary>
        /// Merges additional client update data into current.
        /// </summary>
        /// <param name="additional_version_data">additional update data</param>
        internal void Merge(UpdateInfoContent additional_version_data)
        {
            this.Css = additional_version_data.Css;
            this.Url = additional_version_data.Url;
            this.CurrentAvailableVersion = additional_version_data.CurrentAvailableVersion;
            this.CurrentServerVersion = additional_version_data.CurrentServerVersion;
            foreach (var updateAvailableKVP in additional_version_data.UpdateAvailableCollection)
            {                
                Version version = updateAvailableKVP.Key;
                if (this.p_UpdateAvailableCollection.ContainsKey(version))
                {
                    this.p_UpdateAvailableCollection[version] = updateAvailableKVP.Value;
                }
                else
                {
                    this.p_UpdateAvailableCollection.Add(version, updateAvailableKVP.Value);
                }
            }

            foreach (var messageKVP in additional_version_data.Messages)
            {
                Message msgStruct = messageKVP.Value;
                Message msgStructOld = new Message();
                
                // Only the text and title are replaced; the entry is written back because Message
                // is a struct and the local copy is detached.
                if (this.p_MessageCollection.TryGetValue(msgStruct.Language, out msgStructOld))
                {
                    msgStructOld.Text = msgStruct.Text;
                    msgStructOld.Title = msgStruct.Title;
                    this.p_MessageCollection[msgStruct.Language] = msgStructOld;
                }
                else
                {
                    this.p_MessageCollection.Add(msgStruct.Language, msgStruct);
                }
            }
        }

        #endregion
    }
}
