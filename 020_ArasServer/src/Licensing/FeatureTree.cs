/*
 * Loads the feature hierarchy from the encrypted Data\FeatureTree.xml and keeps it as a flat list
 * of Feature objects linked to their parents. A parsed instance is cached through the ServerConfig
 * base with a cache dependency on the tree file, while an unparsed instance is used to write a new
 * encrypted tree. Writing a tree first decrypts it as a check, then replaces the file and records
 * the date in Data\FeatureTreeInfo.xml, which the constructor reads or creates. LicenseManager
 * looks features up here by name when it consumes licenses.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Linq;
using System.ComponentModel;

using Aras.Web.Configuration;
using Aras.Server.Core;
using System.Web.Caching;

namespace Aras.Server.Licensing
{
	internal class FeatureTree : ServerConfig, IFeatureTree
	{
		/// <summary>
		/// Holds the date of the last tree update, loaded from or saved to _pathFileConfig.
		/// </summary>
		internal FeatureTreeInfo ConfigFilePathInfo;
		private readonly string _pathFileConfig;
		private readonly List<IFeature> _features = new List<IFeature>();
		/// <summary>
		/// Static and shared by all instances: the first parsed request sets it to true, nothing
		/// here resets it, and ParseXmlConfig() reads it to decide whether to parse.
		/// </summary>
		private static bool _doParseOnInit;
		/// <summary>
		/// Static, so each new instance replaces the lookup used by every instance, including the
		/// cached one.
		/// </summary>
		private static IErrorLookup _errorLookup;

		internal FeatureTree(IErrorLookup errorLookup)
			: base(@"Data\FeatureTree.xml")
		{
			_pathFileConfig = GetAbsoluteConfigFilePath(@"Data\FeatureTreeInfo.xml");

			_errorLookup = errorLookup;
			XmlSerializer serializer = new XmlSerializer(typeof(FeatureTreeInfo));
			// When the info file is missing, one with a null modified_on is written at once, so
			// later constructions load it instead.
			if (File.Exists(_pathFileConfig))
			{
				using (Stream xmlFeatureTreeInfo = File.Open(_pathFileConfig, FileMode.Open))
					ConfigFilePathInfo = (FeatureTreeInfo)serializer.Deserialize(xmlFeatureTreeInfo);
			}
			else
			{
				ConfigFilePathInfo = new FeatureTreeInfo();
				this.SaveFeatureTreeConfig();
			}
		}

		private static ServerConfig CreateNewInstance(object[] @params)
		{
			IErrorLookup errorLookup = (IErrorLookup)@params.First();
			return new FeatureTree(errorLookup);
		}

		/// <summary>
		/// With doParseOnInit, the parsed tree of Data\FeatureTree.xml, cached until the file
		/// changes; without it, a new unparsed instance, e.g. to write a new tree.
		/// </summary>
		internal static IFeatureTree CreateFeatureTree(bool doParseOnInit, IErrorLookup errorLookup)
		{
			if (!doParseOnInit)
			{
				return new FeatureTree(errorLookup);
			}
			// Set before GetServerConfig so that ParseXmlConfig() parses the tree when it runs for
			// the cached instance.
			_doParseOnInit = true;
			return (FeatureTree)GetServerConfig("Aras.Server.Licensing.FeatureTree#CachedServerConfig", CreateNewInstance, new object[] { errorLookup });
		}

		protected override void ParseXmlConfig()
		{
			if (_doParseOnInit)
			{
				XmlDocument xmlDoc = GetEncryptedFeatureTree();
				ParseXmlConfig(xmlDoc);
			}
		}

		protected override CacheDependency GetCacheDependency()
		{
			// Ties the cached instance to the tree file's full path, tracking changes from
			// CreationTime on, so a rewrite by UpdateFeatureTree invalidates the cached tree.
			return new CacheDependency(new[] { System.IO.Path.GetFullPath(ConfigFilePath) }, CreationTime);
		}

		protected override void ParseXmlConfig(XmlDocument xmlConfig)
		{
			if (xmlConfig == null)
			{
				throw new ArgumentNullException("xmlConfig");
			}

			// Only the first Feature child of the document element becomes the root; it has no
			// parent and never requires explicit activation.
			XmlElement root = (XmlElement)xmlConfig.DocumentElement.SelectSingleNode("Feature");
			IFeature rootFeature = new Feature(root.GetAttribute("name"), null, false);
			_features.Add(rootFeature);

			ParseChildFeatures(root, rootFeature);
		}

		private void ParseChildFeatures(XmlNode currentFeatureNd, IFeature currentFeature)
		{
			// Depth-first: each child is added right after its parent. For Root with child A and
			// grandchild B, the list order is Root, A, B, and GetFeatureEntries returns matches in
			// that order.
			XmlNodeList lst = currentFeatureNd.SelectNodes("Feature");
			for (int i = 0; i <= lst.Count - 1; i++)
			{
				XmlElement curFeatureNd = (XmlElement)lst[i];
				string featureName = curFeatureNd.GetAttribute("name");
				bool requiresExplicitActivationFlag = false;
				// Only the exact value "1" sets the flag; any other value, or a missing attribute
				// (which GetAttribute returns as empty), leaves it false.
				if (curFeatureNd.GetAttribute("requires_explicit_activation") == "1")
				{
					requiresExplicitActivationFlag = true;
				}

				IFeature f = new Feature(featureName, currentFeature, requiresExplicitActivationFlag);
				_features.Add(f);

				ParseChildFeatures(curFeatureNd, f);
			}
		}

		/// <summary>
		/// A name can appear under several parents, so all ordinal matches are returned; an unknown
		/// name gives an empty list, not null.
		/// </summary>
		public List<IFeature> GetFeatureEntries(string featureName)
		{
			List<IFeature> result = new List<IFeature>(_features.Count);
			result.AddRange(_features.Where(x => string.Equals(x.Name, featureName, StringComparison.Ordinal)));
			return result;
		}

		/// <summary>
		/// Returns the decrypted tree despite its name. I/O errors pass through unchanged, while
		/// any decryption or parse failure becomes FeatureTreeDecryptException.
		/// </summary>
		public XmlDocument GetEncryptedFeatureTree()
		{
			try
			{
				string eFeatureTree = null;
				using (StreamReader fileReader = new StreamReader(ConfigFilePath))
					eFeatureTree = fileReader.ReadToEnd();
				return LicenseManager.Decrypt(eFeatureTree);
			}
			catch (IOException)
			{
				throw;
			}
			catch (Exception)
			{
				throw FeatureTreeDecryptException.Create(_errorLookup);
			}
		}

		public void UpdateFeatureTree(string encryptedFeatureTree)
		{
			try
			{
				// The new content is decrypted only as a check, so data that does not decrypt
				// throws before the file is touched.
				LicenseManager.Decrypt(encryptedFeatureTree);
			}
			catch (Exception)
			{
				throw FeatureTreeDecryptException.Create(_errorLookup);
			}
			using (StreamWriter fileWriter = new StreamWriter(ConfigFilePath))
				fileWriter.Write(encryptedFeatureTree);
			// DateTime.Today keeps only the date, with the time set to midnight.
			ConfigFilePathInfo.modified_on = DateTime.Today;
			SaveFeatureTreeConfig();
		}

		/// <summary>
		/// Rewrites Data\FeatureTreeInfo.xml from ConfigFilePathInfo; FileMode.Create truncates any
		/// existing file.
		/// </summary>
		internal void SaveFeatureTreeConfig()
		{
			// Construct an instance of the XmlSerializer with the type
			// of object that is being serialized.
			XmlSerializer serializer = new XmlSerializer(typeof(FeatureTreeInfo));
			// Writing it to the disk
			using (Stream xmlWriteStreamExample = File.Open(_pathFileConfig, FileMode.Create))
				serializer.Serialize(xmlWriteStreamExample, this.ConfigFilePathInfo);
		}
	}
}
