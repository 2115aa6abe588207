/*
 * Keeps update information in VersionServer.xml inside the temp folder. StoreToVersionFile checks
 * an incoming signed UpdateInfo, merges its content into the file's data, stamps the current UTC
 * time and hands the result to a thread-pool write. LoadVersionFile, IsUpdateNeeded and
 * IncludeUpdateMessageToDom read the file through LoadFromVersionFile. One static ReaderWriterLock
 * orders the reads and writes, and the interval always comes from PSettings, not from the file.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Compilation;
using System.Xml;
using System.Xml.XPath;
using Aras.Common.Cryptography;
using Aras.Common.Service;
using Aras.Server.Core;
using Aras.Utils;

namespace Aras.Server.Core
{
	internal class VersionConfig
	{
		private const string FileName = "VersionServer.xml";
		/// <summary>
		/// Static fields initialize in textual order once per AppDomain, so the first use of this
		/// class fixes the folder and the interval settings.
		/// </summary>
		private static readonly string TempFolder = InitializeTempFolderPath();
		private static readonly ReaderWriterLock RwLock = new ReaderWriterLock();
		private static readonly UpdateCheckSettings PSettings = InitializeUpdateCheckSettings();

		private VersionConfig()
		{
		}

		private static string InitializeTempFolderPath()
		{
			string defaultPath = Utilities.ServerMapPath("temp");

			if (HttpContext.Current != null)
			{
				// With an HTTP context, the temp_folder operating parameter wins, with the mapped
				// temp path as its fallback.
				return (string)InnovatorApplication.GetOperatingParameter(
					new InnovatorContext(HttpContext.Current).Session, "temp_folder", defaultPath);
			}

			return defaultPath;
		}

		private static UpdateCheckSettings InitializeUpdateCheckSettings()
		{
			string updateCheckSettingsTypeName = string.Empty;

			if (HttpContext.Current != null)
			{
				updateCheckSettingsTypeName = InnovatorServerConfig.GetServerConfig().UpdateCheck.Interval.TypeName;
			}

			if (string.IsNullOrEmpty(updateCheckSettingsTypeName))
			{
				return new UpdateCheckSettings();
			}

			// The false argument makes an unknown type name yield null instead of an exception,
			// which falls back to the 24-hour default.
			var updateCheckSettingsType = BuildManager.GetType(updateCheckSettingsTypeName, false);

			if (updateCheckSettingsType == null)
			{
				return new UpdateCheckSettings();
			}

			return new UpdateCheckSettingsWrapper(updateCheckSettingsType);
		}

		internal static void StoreToVersionFile(CallContext cco, XmlDocument inDom, XmlDocument outdom)
		{
			// Accepts Envelope and Body either in the SOAP 1.1 namespace or without a namespace,
			// with StoreVersionFile directly under Body.
			XmlNode xNode = inDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/StoreVersionFile");
			if (xNode == null)
			{
				throw new ArgumentException("StoreVersionFile tag is missed");
			}

			UpdateInfo uInfo = UpdateInfo.Deserialize(xNode.InnerXml);

			// Content is merged only after RSACryptoHelper.Verify accepts the UpdateInfo; a
			// failure becomes a server exception keyed on CryptographicException.
			if (!RSACryptoHelper.Verify(uInfo))
			{
				throw ServerExceptionFactory.Create(cco.ErrorLookup, typeof(CryptographicException));
			}

			UpdateInfoContent storeNow = null;
			LoadFromVersionFile(ref storeNow);
			UpdateInfoContent updateInfo = new UpdateInfoContent();
			if (!updateInfo.LoadFromXml(uInfo.content))
			{
				throw ServerExceptionFactory.Create(cco.ErrorLookup, typeof(VersionInfoContentException));
			}

			storeNow.Merge(updateInfo);

			storeNow.LatestUpdateTime = DateTime.Now.ToUniversalTime();
			XmlDocument Outdom = storeNow.SerializeToDom();
			// The write runs on the thread pool and is not awaited, so the response below is built
			// from the in-memory document, possibly before the file is saved.
			BeginStoreToVersionFile(Outdom, CompleteStoreToVersionFile);

			XmlElement nd = XML.MakeBordersImplementation(outdom);
			nd.AppendChild(outdom.ImportNode(Outdom.DocumentElement, true));
		}

		private delegate void StoreToVersionFileHandler(XmlDocument dom);

		private static void StoreToVersionFile_implementation(XmlDocument dom)
		{
			// A timeout of -1 waits indefinitely; the writer lock excludes concurrent loads and
			// other writes of the same file.
			RwLock.AcquireWriterLock(-1);
			try
			{
				using (FileStream fs = File.Open(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName), FileMode.Create, FileAccess.Write))
				{
					dom.Save(fs);
				}
			}
			finally
			{
				RwLock.ReleaseWriterLock();
			}
		}

		private static void BeginStoreToVersionFile(XmlDocument dom, AsyncCallback callback)
		{
			StoreToVersionFileHandler handler = StoreToVersionFile_implementation;
			// The handler travels as AsyncState so the callback can call EndInvoke on the same
			// delegate instance.
			handler.BeginInvoke(dom,
				callback,
				handler);
		}

		private static void CompleteStoreToVersionFile(IAsyncResult ar)
		{
			EndStoreToVersionFile(ar);
		}

		private static void EndStoreToVersionFile(IAsyncResult ar)
		{
			StoreToVersionFileHandler method = (StoreToVersionFileHandler)ar.AsyncState;
			method.EndInvoke(ar);
		}

		private static void LoadFromVersionFile(ref UpdateInfoContent versionData)
		{
			XmlDocument psVersionDom = XML.CreateNewXMLDocument();
			XPathNavigator xpath = psVersionDom.CreateNavigator();

			versionData = new UpdateInfoContent();
			try
			{
				LoadFromVersionFile_implementation(psVersionDom);
			}
			catch (XmlException)
			{
				// Malformed XML rewrites the file with default content so the next load parses; a
				// missing file or folder is not created here.
				ReinitVersionFile();
				xpath.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty);
			}
			catch (FileNotFoundException)
			{
				xpath.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty);
			}
			catch (DirectoryNotFoundException)
			{
				xpath.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty);
			}

			// Every failure path leaves an empty Update root, so LoadFromXml succeeds and the
			// fields keep their defaults, e.g. a LatestUpdateTime of DateTime.MinValue.
			versionData.LoadFromXml(psVersionDom.OuterXml);

			// Set after LoadFromXml, which does not read Interval, so the configured value
			// applies.
			versionData.Interval = PSettings.Interval;
		}

		internal static bool IsUpdateNeeded()
		{
			UpdateInfoContent updateInfoContent = null;
			LoadFromVersionFile(ref updateInfoContent);

			DateTime updateTime = updateInfoContent.LatestUpdateTime;

			DateTime dtRefresh = updateTime.AddHours(updateInfoContent.Interval);
			// Example: a last update at 10:00 UTC with interval 24 gives a refresh at 10:00 the
			// next day. At 09:00 that day the span is +1 h and no check is needed; at 11:00 it is
			// -1 h and one is. A missing file gives DateTime.MinValue, so a check is reported as
			// due.
			TimeSpan result = dtRefresh.Subtract(DateTime.UtcNow);
			if (result < TimeSpan.Zero)
			{
				// Update interval has been overdue, need to perform update check.
				return true;
			}
			return false;
		}

		internal static void LoadVersionFile(XmlDocument outDom)
		{
			UpdateInfoContent versionData = null;
			LoadFromVersionFile(ref versionData);
			XmlElement nd = XML.MakeBordersImplementation(outDom);
			nd.AppendChild(outDom.ImportNode(versionData.SerializeToDom().DocumentElement, true));
		}

		internal static void DeleteVersionFile(XmlDocument outDom)
		{
			XML.MakeBordersImplementation(outDom);

			DeleteVersionFile_implementation();
		}

		private static void LoadFromVersionFile_implementation(XmlDocument outDom)
		{
			RwLock.AcquireReaderLock(-1);
			try
			{
				using (FileStream fs = File.OpenRead(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName)))
				{
					outDom.Load(fs);
				}
			}
			finally
			{
				RwLock.ReleaseReaderLock();
			}
		}

		private static void DeleteVersionFile_implementation()
		{
			RwLock.AcquireReaderLock(-1);
			try
			{
				// File.Delete does not raise for a file that is already gone.
				File.Delete(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName));
			}
			finally
			{
				RwLock.ReleaseReaderLock();
			}
		}

		private static void ReinitVersionFile()
		{
			// Default content has available False, no messages and a LatestUpdateTime of
			// DateTime.MinValue, so IsUpdateNeeded reports a check as due after a reinit.
			XmlDocument dom = (new UpdateInfoContent()).SerializeToDom();

			RwLock.AcquireWriterLock(-1);
			try
			{
				using (FileStream fs = File.Open(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName), FileMode.Create, FileAccess.Write))
				{
					dom.Save(fs);
				}
			}
			finally
			{
				RwLock.ReleaseWriterLock();
			}
		}

		internal static void IncludeUpdateMessageToDom(XmlDocument outDom, string xpath)
		{
			if (outDom.DocumentElement == null)
			{
				XML.MakeBordersImplementation(outDom);
			}

			UpdateInfoContent versionData = null;
			LoadFromVersionFile(ref versionData);
			if (!versionData.UpdateAvailable)
			{
				return;
			}

			StringBuilder bld = new StringBuilder();
			StringBuilder sXml = bld;
			sXml.Append("<Item type='Message' typeId='F8F19489113C487B860733E7F7D5B12D' id='UpdateInfoMessage'>");
			sXml.AppendFormat("<priority>{0}</priority>", int.MaxValue);
			sXml.Append("<id>UpdateInfoMessage</id>");

			UpdateInfoContent.Message message;
			// Falls back to the default language's message; the indexer raises
			// KeyNotFoundException when that language is missing too.
			if (!versionData.Messages.TryGetValue(I18nSessionContext.Current.GetLanguageCode(), out message))
			{
				message = versionData.Messages[I18nSessionContext.Current.GetDefaultLanguageCode()];
			}
			sXml.AppendFormat("<text xml:lang='{0}'>{1}</text>", message.Language, message.Text);
			sXml.AppendFormat("<title xml:lang='{0}'>{1}</title>", message.Language, message.Title);

			sXml.Append("<is_standard_template>1</is_standard_template>");
			sXml.Append("<type>Standard</type>");
			sXml.AppendFormat("<css>{0}</css>", versionData.Css);
			sXml.AppendFormat("<url>{0}</url>", versionData.Url);
			sXml.Append("</Item>");

			XmlDocument dom = XML.CreateNewXMLDocument();
			dom.LoadXml(bld.ToString());
			XmlNode itemNode = outDom.ImportNode(dom.DocumentElement, true);

			outDom.SelectSingleNode(xpath).AppendChild(itemNode);
		}

		internal static XmlDocument GetServerInfo(CallContext cco)
		{
			var asm = System.Reflection.Assembly.GetExecutingAssembly();
			var version = asm.GetName().Version;
			var license = InnovatorServerConfig.GetServerConfig().GetXmlConfig().SelectSingleNode("/Innovator/License/@lic_key");
			var languagesList = cco.Cache.GetLanguagesListFromCache();
			var Outdom = XML.CreateNewXMLDocument();
			var xmlNav = Outdom.CreateNavigator();
			xmlNav.AppendChildElement(String.Empty, "ServerInfo", String.Empty, string.Empty);
			xmlNav.MoveToChild("ServerInfo", String.Empty);
			xmlNav.AppendChildElement(String.Empty, "Version", String.Empty, version.ToString());

			if (license != null)
				xmlNav.AppendChildElement(String.Empty, "Key", String.Empty, license.InnerText);

			var codes = new System.Collections.Generic.List<string>();
			foreach (var lang in languagesList)
			{
				codes.Add(lang.Code);
			}

			// Codes are joined with commas, e.g. en and de give en,de; Key is omitted when the
			// license has no lic_key attribute.
			xmlNav.AppendChildElement(String.Empty, "LanguageCodes", String.Empty, string.Join(",", codes));

			return Outdom;
		}
	}
}
