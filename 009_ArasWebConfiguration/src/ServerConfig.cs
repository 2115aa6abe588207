using System;
using System.IO;
using System.Resources;
using System.Xml;
using Aras.Net;
using System.Web;
using System.Web.Caching;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Threading;

namespace Aras.Web.Configuration {
	/// <summary>
	/// Contains functionality for client web-application configuration related to the web-server settings configuration.
	/// </summary>
	public class ServerConfig {

		/// <summary>
		/// Factory method to create a new instance of ServerConfig.
		/// </summary>
		/// <param name="parameters">Parameters required to initialize a new instance of ServerConfig.</param>
		/// <returns>A new instance of ServerConfig.</returns>
		protected delegate ServerConfig CreateNewInstanceRT(params object[] parameters);

		// The single configuration file common to all instances to enable hot-reload of configuration.
		internal string BasicConfigFilePath;

		// The instance wide ReaderWriterLock object
		private static readonly ReaderWriterLock Readerlock = new ReaderWriterLock();

		// Gets or initializes an instance wide serverConfig object thus providing a singleton interface.
		protected static ServerConfig GetServerConfig(string cachedInstanceKey, CreateNewInstanceRT createNewInstance) {
			// An empty array is passed so the factory always gets a non-null parameter list.
			return GetServerConfig(cachedInstanceKey, createNewInstance, new object[] { });
		}

		// Gets or initializes an instance wide serverConfig object thus providing a singleton interface using the custom initializer.
		protected static ServerConfig GetServerConfig(string cachedInstanceKey, CreateNewInstanceRT createNewInstance, object[] parameters) {
			if (createNewInstance == null) {
				throw new ArgumentNullException("createNewInstance");
			}

			ServerConfig serverConfig = null;

			Readerlock.AcquireReaderLock(Timeout.Infinite);
			try {
				//Get cached instance
				serverConfig = (ServerConfig)HttpRuntime.Cache.Get(cachedInstanceKey);
			} finally {
				Readerlock.ReleaseReaderLock();
			}

			//If cache entry does not exist as yet, create new instance and add it to the cache
			if (serverConfig == null) {
				serverConfig = createNewInstance(parameters);
				// Parsing runs before the writer lock is taken, so a slow or failing parse never
				// blocks readers; if it throws, nothing is cached and the next call tries again.
				serverConfig.ParseXmlConfig();
				Readerlock.AcquireWriterLock(Timeout.Infinite);
				try {					
					// Cache.Add leaves an existing entry in place, so when two requests both miss
					// and build an instance, the one cached first stays and later lookups get that
					// one while this caller returns its own copy.
					HttpRuntime.Cache.Add(
						cachedInstanceKey,
						serverConfig,
						serverConfig.GetCacheDependency(),
						Cache.NoAbsoluteExpiration,
						Cache.NoSlidingExpiration,
						CacheItemPriority.Normal, null);
				} finally {
					Readerlock.ReleaseWriterLock();
				}
			}

			return serverConfig;
		}

		internal static XmlDocument CreateXmlDocument() {
			return WindowsAuthenticationHelper.CreateXmlDocument();
		}

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		public string GetBasicConfigFilePath() {
			return BasicConfigFilePath;
		}

		// The configuration file specific to the instance.
		protected string ConfigFilePath { get; set; }
		[SuppressMessage("Microsoft.Naming", "CA1721:PropertyNamesShouldNotMatchGetMethods")]
		protected DateTime CreationTime { get; set; }


		// constructor
		protected ServerConfig(string basicConfigFileName, string configFileName)
			: this(configFileName) {
			// derive path to the configuration files common to all instances
			BasicConfigFilePath = GetAbsoluteConfigFilePath(basicConfigFileName);
			// read out a configuration file with particular options of a server
			XmlDocument xmlDoc = CreateXmlDocument();
			xmlDoc.Load(BasicConfigFilePath);

			// The predicate skips an empty value attribute, so an empty or missing value keeps the
			// path set by the other constructor.
			XmlNode configFilePathNode = xmlDoc.SelectSingleNode("/ConfigFilePath/@value[.!='']");
			if (configFilePathNode != null) {
				// but also a particular configuration file with an unique name
				ConfigFilePath = GetAbsoluteConfigFilePath(configFilePathNode.InnerText);
			}
		}

		protected static string GetAbsoluteConfigFilePath(string configFileName) {
			// Relative names resolve against the application folder, not the process working
			// directory.
			string baseFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
			return Path.Combine(baseFolder, configFileName);
		}

		/// <summary>
		/// CreationTime is set first so it is never later than the moment the files are read.
		/// </summary>
		protected ServerConfig(string configFileName) {
			CreationTime = DateTime.Now;
			// Make sure we get a full path for the file
			ConfigFilePath = GetAbsoluteConfigFilePath(configFileName);
		}

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		protected virtual CacheDependency GetCacheDependency() {
			// Both files are watched, so editing either one evicts the cached instance and the
			// next GetServerConfig call builds and parses a fresh one.
			string[] dependencies = {Path.GetFullPath(BasicConfigFilePath), Path.GetFullPath(ConfigFilePath)};
			// Passing CreationTime makes any file change after construction count, including one
			// made while parsing was still running.
			return new CacheDependency(dependencies, CreationTime);
		}

		protected virtual void ParseXmlConfig() {
			XmlDocument xmlDoc = CreateXmlDocument();
			xmlDoc.Load(ConfigFilePath);
			ParseXmlConfig(xmlDoc);
		}

		[SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId = "System.Xml.XmlNode")]
		protected virtual void ParseXmlConfig(XmlDocument xmlConfig) {}

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		public string GetCreationTime() {
		    	return CreationTime.ToString(CultureInfo.InvariantCulture);
		}
	}
}
