/*
 * Builds an XML diagnostics snapshot of the running server and resolves named operating
 * parameters. ServerInfoXmlDom creates a ServerInfo root and records the config path and init
 * time, or the error raised while reading them. It then appends licensing, software, directory,
 * server and AppDomain sections in that order, each filled by a private Push helper that writes
 * into the node it is given. One shared helper writes assembly details both for the executing
 * assembly and for every assembly loaded in the AppDomain.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
	public static class InnovatorApplication
	{
		/// <summary>
		/// Falls back to false if the parameter is missing or if reading the config raises
		/// ServerConfigException; other exceptions still propagate.
		/// </summary>
		static internal bool SetErrorMessageStackTrace
		{

			get
			{
				bool returnValue = false;

				try
				{
					returnValue = Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(GetOperatingParameter(null, "SetErrorMessageStackTrace", false));
				}
				catch(ServerConfigException)
				{
				}

				return returnValue;
			}
		}

		static internal string GetTempFolder(IInnovatorSession session, string defaultValue)
		{
			return Convert.ToString(GetOperatingParameter(session, "temp_folder", defaultValue));
		}

		/// <summary>
		/// Resolution order is the session value first, when a session is given and its value is
		/// non-null, then the server config with defaultValue.
		/// </summary>
		static internal object GetOperatingParameter(IInnovatorSession session, string parameterName, object defaultValue)
		{
			if (session != null)
			{
				object returnValue = session[parameterName];

				if (returnValue != null)
				{
					return returnValue;
				}
			}

			InnovatorServerConfig serverConfig = InnovatorServerConfig.GetServerConfig();

			return serverConfig.GetOperatingParameter(parameterName, defaultValue);
		}

		/// <summary>
		/// A config read failure does not abort the snapshot; it is stored as an "error" attribute
		/// and the remaining sections are still built.
		/// </summary>
		public static XmlDocument ServerInfoXmlDom(CallContext callContext)
		{
			if(callContext == null)
			{
				throw new System.ArgumentNullException("callContext");
			}

			System.Xml.XmlDocument dom = null;
			dom = XML.CreateNewXMLDocument("<ServerInfo/>");
			System.Xml.XmlElement root = null;
			root = dom.DocumentElement;
			System.Xml.XmlNode node = null;

			try
			{
				InnovatorServerConfig innovatorConfig = InnovatorServerConfig.GetServerConfig();
				root.SetAttribute("configfile_path", innovatorConfig.GetConfigFilePath());
				root.SetAttribute("init_date", innovatorConfig.GetCreationTime());
			}
			catch(Exception ex)
			{
				root.SetAttribute("error", ex.Message);
			}

			// Invariant culture keeps the timestamp format independent of the server's regional
			// settings.
			root.SetAttribute("info_date", System.DateTime.UtcNow.ToString(System.Globalization.CultureInfo.InvariantCulture));

			node = root.AppendChild(dom.CreateElement("licensing"));
			InnovatorApplication.PushLicensingInfo(dom, node);

			node = root.AppendChild(dom.CreateElement("software"));
			InnovatorApplication.PushSoftwareInfo(dom, node);

			node = root.AppendChild(dom.CreateElement("directory"));
			// The same directory node receives two folder children: the parent of the mapped root,
			// then the bin folder.
			InnovatorApplication.PushDirectoryInfo(dom, node, "../.");
			InnovatorApplication.PushDirectoryInfo(dom, node, "bin");

			node = root.AppendChild(dom.CreateElement("server"));
			InnovatorApplication.PushServerInfo((System.Xml.XmlElement) node, callContext);

			node = root.AppendChild(dom.CreateElement("AppDomain"));
			InnovatorApplication.PushAppdomainInfo(dom, (System.Xml.XmlElement) node);

			return dom;
		}

		/// <summary>
		/// Copies selected IIS server variables and request paths onto the element as attributes; a
		/// variable absent from the collection is passed to SetAttribute as null.
		/// </summary>
		static private void PushServerInfo(XmlElement n, CallContext cco)
		{
			NameValueCollection vars = cco.ContextII.ServerVariables;

			n.SetAttribute("MachineName", Utilities.ServerMashineName());
			n.SetAttribute("APPL_MD_PATH", vars["APPL_MD_PATH"]);
			n.SetAttribute("APPL_PHYSICAL_PATH", vars["APPL_PHYSICAL_PATH"]);
			n.SetAttribute("LOCAL_ADDR", vars["LOCAL_ADDR"]);
			n.SetAttribute("PATH_INFO", vars["PATH_INFO"]);
			n.SetAttribute("PATH_TRANSLATED", vars["PATH_TRANSLATED"]);
			n.SetAttribute("SERVER_NAME", vars["SERVER_NAME"]);
			n.SetAttribute("SERVER_PORT", vars["SERVER_PORT"]);
			n.SetAttribute("SERVER_PORT_SECURE", vars["SERVER_PORT_SECURE"]);
			n.SetAttribute("SERVER_PROTOCOL", vars["SERVER_PROTOCOL"]);
			n.SetAttribute("SERVER_SOFTWARE", vars["SERVER_SOFTWARE"]);
			n.SetAttribute("HTTP_HOST", vars["HTTP_HOST"]);
			n.SetAttribute("URL", vars["URL"]);

			n.SetAttribute("ApplicationPath", cco.Request.ApplicationPath);
			n.SetAttribute("CurrentExecutionFilePath", cco.Request.CurrentExecutionFilePath.ToString());
			n.SetAttribute("FilePath", cco.Request.FilePath);

			n.SetAttribute("INSTANCE_ID", vars["INSTANCE_ID"]);
			n.SetAttribute("INSTANCE_META_PATH", vars["INSTANCE_META_PATH"]);

			n.SetAttribute("APPL_MD_PATH", vars["APPL_MD_PATH"]);

			n.SetAttribute("APP_POOL_ID", vars["APP_POOL_ID"]);

			n.SetAttribute("SCRIPT_NAME", vars["SCRIPT_NAME"]);
		}

		/// <summary>
		/// Writes one numbered signature element per distinct MAC address, then a license element
		/// holding the key, counts, version and init status.
		/// </summary>
		static private void PushLicensingInfo(XmlDocument dom, XmlNode node)
		{
			XmlElement e_license = null;
			StringCollection sigs = null;
			System.Collections.ArrayList ordered = new System.Collections.ArrayList();
			int j = 0;

			sigs = License.GetMacAddresses();

			string name = null;
			foreach(string item in sigs)
			{
				name = item;
				// Duplicates are dropped before sorting, so each address appears once: for input
				// {B, A, B}, ordered becomes [A, B] after Sort.
				if(ordered.IndexOf(name) < 0)
				{
					ordered.Add(name);
				}
			}

			ordered.Sort();

			j = 0;
			// Numbering starts at 1 because j is incremented before use: A gets n="1" and B gets
			// n="2".
			foreach(string sig in ordered)
			{
				j++;
				e_license = (System.Xml.XmlElement) node.AppendChild(dom.CreateElement("signature"));
				e_license.SetAttribute("n", j.ToString());
				e_license.InnerText = sig;
			}

			e_license = (System.Xml.XmlElement) node.AppendChild(dom.CreateElement("license"));

			try
			{
				InnovatorServerConfig config = InnovatorServerConfig.GetServerConfig();
				e_license.SetAttribute("key", InnovatorServerConfig.GetLicenseKey());
				e_license.SetAttribute("count", InnovatorServerConfig.GetLicenseCount().ToString());
				e_license.SetAttribute("max", InnovatorServerConfig.GetLicenseMax().ToString());
				e_license.SetAttribute("version", config.GetLicenseInnovatorVersion());
				e_license.SetAttribute("init_failed", config.InitFailed().ToString());
				e_license.SetAttribute("fail_reason", config.GetErrorDetails());
			}
			catch(Exception ex)
			{
				e_license.SetAttribute("init_failed", "True");
				e_license.SetAttribute("fail_reason", ex.Message);
			}
		}

		static private void PushSoftwareInfo(XmlDocument dom, XmlNode node)
		{
			System.Reflection.Assembly ass = System.Reflection.Assembly.GetExecutingAssembly();

			InnovatorApplication.PushAssemblyInfo(dom, node, ass);
		}

		/// <summary>
		/// The subfolder is resolved through the server map path and each top-level file is listed
		/// with UTC times, size and an MD5 hex digest; Directory.GetFiles does not recurse into
		/// subfolders.
		/// </summary>
		static private void PushDirectoryInfo(XmlDocument dom, XmlNode node, string subfolder)
		{
			string dirPath = null;
			System.Xml.XmlElement e_folder = null;
			System.Xml.XmlElement e_file = null;

			dirPath = Utilities.ServerMapPath(subfolder);

			e_folder = (XmlElement) node.AppendChild(dom.CreateElement("folder"));
			e_folder.SetAttribute("name", subfolder);
			e_folder.SetAttribute("pathname", dirPath);

			string fi;
			System.IO.FileInfo info;
			string[] localFiles = System.IO.Directory.GetFiles(dirPath);
			for(int i = 0; i < localFiles.Length; i++)
			{
				fi = localFiles[i];

				info = new System.IO.FileInfo(fi);

				e_file = (XmlElement) e_folder.AppendChild(dom.CreateElement("file"));
				e_file.SetAttribute("Name", info.Name);
				e_file.SetAttribute("CreationTime", info.CreationTimeUtc.ToString(System.Globalization.CultureInfo.InvariantCulture));
				e_file.SetAttribute("LastWriteTime", info.LastWriteTimeUtc.ToString(System.Globalization.CultureInfo.InvariantCulture));
				e_file.SetAttribute("Length", info.Length.ToString());
				// Each file is opened and fully read to hash it, so the cost grows with the total
				// size of the folder.
				e_file.SetAttribute("md5sum", file_md5sum(info));
			}
		}

		/// <summary>
		/// Returns the 16-byte MD5 hash as 32 uppercase hex characters, two per byte; for example,
		/// byte 0x0A becomes "0A".
		/// </summary>
		static private string file_md5sum(System.IO.FileInfo file)
		{
			System.Security.Cryptography.MD5CryptoServiceProvider md5 = new System.Security.Cryptography.MD5CryptoServiceProvider();
			try
			{
				System.IO.FileStream newFile = null;
				newFile = file.OpenRead();
				byte[] md5Bytes = md5.ComputeHash(newFile);
				newFile.Close();

				System.Text.StringBuilder fullHash = new System.Text.StringBuilder(32);

				// The bound 15 is inclusive and matches MD5's fixed 16-byte output.
				for(int j = 0; j <= 15; j++)
				{
					fullHash.AppendFormat("{0:X2}", md5Bytes[j]);
				}

				return fullHash.ToString();
			}
			finally
			{
				if(md5 != null)
				{
					((IDisposable) md5).Dispose();
				}
			}
		}

		/// <summary>
		/// Appends an assembly element with the name, full name and version parts, plus one module
		/// child per loaded module.
		/// </summary>
		static private void PushAssemblyInfo(XmlDocument dom, XmlNode node, System.Reflection.Assembly ass)
		{
			XmlElement e_ass = null;
			XmlElement e_mod = null;
			System.Reflection.AssemblyName name = null;
			System.Reflection.Module mod = null;

			e_ass = (XmlElement) node.AppendChild(dom.CreateElement("assembly"));
			name = ass.GetName();

			e_ass.SetAttribute("name", name.Name);
			e_ass.SetAttribute("fullname", name.FullName);
			e_ass.SetAttribute("build", name.Version.Build.ToString());
			e_ass.SetAttribute("major", name.Version.Major.ToString());
			e_ass.SetAttribute("minor", name.Version.Minor.ToString());
			e_ass.SetAttribute("revision", name.Version.Revision.ToString());

			foreach(System.Reflection.Module m in ass.GetLoadedModules())
			{
				mod = m;

				e_mod = (XmlElement) e_ass.AppendChild(dom.CreateElement("module"));
				e_mod.SetAttribute("FullyQualifiedName", mod.FullyQualifiedName);
				e_mod.SetAttribute("Name", mod.Name);
				e_mod.SetAttribute("ScopeName", mod.ScopeName);
			}
		}

		/// <summary>
		/// Puts AppDomain properties on the given element itself and setup properties on a
		/// SetupInformation child, then adds an assembly element for each loaded assembly.
		/// </summary>
		static private void PushAppdomainInfo(XmlDocument dom, XmlElement n)
		{
			System.AppDomain ad = System.AppDomain.CurrentDomain;
			System.AppDomainSetup asetup = ad.SetupInformation;

			// The SetupInformation child is appended before the assembly elements, so it comes
			// first among the node's children.
			System.Xml.XmlElement e_asetup = (System.Xml.XmlElement) n.AppendChild(dom.CreateElement("SetupInformation"));

			n.SetAttribute("BaseDirectory", ad.BaseDirectory);
			n.SetAttribute("DynamicDirectory", ad.DynamicDirectory);
			n.SetAttribute("FriendlyName", ad.FriendlyName);
			n.SetAttribute("RelativeSearchPath", ad.RelativeSearchPath);

			e_asetup.SetAttribute("ApplicationBase", asetup.ApplicationBase);
			e_asetup.SetAttribute("ApplicationName", asetup.ApplicationName);
			e_asetup.SetAttribute("CachePath", asetup.CachePath);
			e_asetup.SetAttribute("ConfigurationFile", asetup.ConfigurationFile);
			e_asetup.SetAttribute("DynamicBase", asetup.DynamicBase);
			e_asetup.SetAttribute("LicenseFile", asetup.LicenseFile);
			e_asetup.SetAttribute("PrivateBinPath", asetup.PrivateBinPath);
			e_asetup.SetAttribute("PrivateBinPathProbe", asetup.PrivateBinPathProbe);

			// GetAssemblies reflects the moment of the call, so assemblies loaded later are not
			// listed.
			System.Reflection.Assembly[] loadedAssemblies = ad.GetAssemblies();
			foreach(System.Reflection.Assembly ass in loadedAssemblies)
			{
				InnovatorApplication.PushAssemblyInfo(dom, n, ass);
			}
		}
	}
}
