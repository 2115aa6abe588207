/*
 * Tracks which feature licenses each session has consumed and serves the license administration
 * calls. ConsumeLicense looks the feature up in the cached feature tree and reuses a license
 * already consumed in the session for that feature or an inheritable ancestor. Otherwise it loads
 * Feature License items from the database, validates them, and records the first valid one in a
 * static per-session dictionary. Administrative methods require a super user, then read or replace
 * the encrypted feature tree or import a license item. The proxies and session come from the
 * CallContext constructor or the properties and must be set before the methods that use them run.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Licensing
{
	internal class LicenseManager : ILicenseManager
	{
		/// <summary>
		/// Shared by all instances and threads. Keys are "aras_user_" plus the session id (see
		/// GetSessionId); values are the licenses consumed in that session, held in plain List
		/// objects that are changed in place.
		/// </summary>
		internal static readonly ConcurrentDictionary<string, List<IFeatureLicense>> ConsumedLicensesCollection = new ConcurrentDictionary<string, List<IFeatureLicense>>();

		private IErrorLookup _errorLookup;
		private IFeatureTree _featureTree;
		private IInnovatorSession _innovatorSession;
		private IVariables _innovatorVariables;
		private IDelete _deleteItem;
		private IAddItemProxy _addItemProxy;
		private IGetItemProxy _getItemProxy;
		private IInnovatorDatabase _innovatorDatabase;
		private ISecurityPermissions _securityPermissions;

		/// <summary>
		/// Creates the cached, parsed feature tree on first use, unless a tree was assigned through
		/// the setter.
		/// </summary>
		internal IFeatureTree FFeatureTree
		{
			get
			{
				if (this._featureTree == null)
				{
					this._featureTree = FeatureTree.CreateFeatureTree(true, ErrorLookup);
				}
				return this._featureTree;
			}
			set
			{
				this._featureTree = value;
			}
		}

		internal IInnovatorSession InnovatorSession
		{
			get
			{
				return _innovatorSession;
			}
			set
			{
				_innovatorSession = value;
			}
		}

		internal IVariables InnovatorVariables
		{
			get
			{
				return _innovatorVariables;
			}
			set
			{
				_innovatorVariables = value;
			}
		}

		internal IDelete DeleteItemProxy
		{
			get
			{
				return this._deleteItem;
			}
			set
			{
				_deleteItem = value;
			}
		}

		internal IAddItemProxy AddItemProxy
		{
			get
			{
				return this._addItemProxy;
			}
			set
			{
				_addItemProxy = value;
			}
		}

		internal IGetItemProxy GetItemProxy
		{
			get
			{
				return this._getItemProxy;
			}
			set
			{
				_getItemProxy = value;
			}
		}

		internal IInnovatorDatabase InnovatorDatabase
		{
			get
			{
				return _innovatorDatabase;
			}
			set
			{
				_innovatorDatabase = value;
			}
		}

		internal IErrorLookup ErrorLookup
		{
			get
			{
				return _errorLookup;
			}
			set
			{
				_errorLookup = value;
			}
		}

		internal ISecurityPermissions SecurityPermissions
		{
			get
			{
				return _securityPermissions;
			}
			set
			{
				_securityPermissions = value;
			}
		}

		/// <summary>
		/// Drops the whole entry for the key. sessionId is used as given, without the prefix
		/// GetSessionId adds, and a missing key is ignored.
		/// </summary>
		internal static void ReleaseAllLicensesConsumedInSpecificSession(string sessionId)
		{
			List<IFeatureLicense> res = null;
			LicenseManager.ConsumedLicensesCollection.TryRemove(sessionId, out res);
		}

		public void ReleaseLicense(string id)
		{
			if (string.IsNullOrEmpty(id))
			{
				throw new System.ArgumentNullException("id");
			}

			// Only a license consumed in the current session can be released; any other id throws
			// LicenseWasNotConsumedException.
			if (!IsLicensenseAlreadyConsumed(id))
			{
				throw LicenseWasNotConsumedException.Create(
					ErrorLookup,
					new FailedItemDetails("Property", CriteriaType.Id, id));
			}

			//берем дескриптор текущей сессии
			string sId = GetSessionId();

			//пытаемся получить лицензии, потраченные в этой сессии
			List<IFeatureLicense> consumedLicenses = null;
			if (LicenseManager.ConsumedLicensesCollection.TryGetValue(sId, out consumedLicenses))
			{
				//если в этой сессии полученные ранее лицензии присутствуют(в соответствующем списке), то удаляем
				foreach (IFeatureLicense res in consumedLicenses)
				{
					if (string.Equals(id, res.Id, StringComparison.Ordinal))
					{
						// Only the first entry with that id is removed. The break also ends the
						// loop before the changed list is enumerated again, which would throw.
						consumedLicenses.Remove(res);
						break;
					}
				}
			}
		}

		public string GetFeatureTree()
		{
			// For super users only: returns the decrypted tree XML as a string.
			this.SecurityPermissions.ThrowErrorIfNotSuperUser(this.ErrorLookup, "GetFeatureTree", true);
			XmlDocument resultFeatureTree = this.FFeatureTree.GetEncryptedFeatureTree();
			return resultFeatureTree.OuterXml;
		}

		public void UpdateFeatureTree(string encryptedFeatureTree)
		{
			this.SecurityPermissions.ThrowErrorIfNotSuperUser(this.ErrorLookup, "UpdateFeatureTree", true);
			if (String.IsNullOrEmpty(encryptedFeatureTree))
			{
				throw new ArgumentNullException("encryptedFeatureTree");
			}
			// An unparsed instance is enough, since it only checks and writes the file; the cached
			// parsed tree is tied to that file by its cache dependency.
			IFeatureTree featureTree = FeatureTree.CreateFeatureTree(false, ErrorLookup);
			featureTree.UpdateFeatureTree(encryptedFeatureTree);
		}

		public void ImportFeatureLicense(string encryptedFeatureLicense)
		{
			this.SecurityPermissions.ThrowErrorIfNotSuperUser(this.ErrorLookup, "ImportFeatureLicense", true);
			// Decrypting first rejects input that is empty or does not decrypt, before anything is
			// deleted.
			XmlNode newLicense = FeatureLicense.DecryptLicense(encryptedFeatureLicense, ErrorLookup);
			string id = XML.GetNodeElement(newLicense, "id");
			string actKey = XML.GetNodeElement(newLicense, "activation_key");
			
			XmlDocument doc = XML.CreateNewXMLDocument();
			XmlDocument result = XML.CreateNewXMLDocument();
			doc.LoadXml("<Item type='Feature License' action='delete' />");
			// Removes any stored license with the same activation key, so the import replaces it.
			// Apostrophes are doubled for the where clause: ab'c becomes activation_key='ab''c',
			// and a null key becomes activation_key=''.
			doc.DocumentElement.SetAttribute("where", "activation_key='" + (actKey ?? String.Empty).Replace("'", "''") + "'");
			this.DeleteItemProxy.DeleteItem(doc);

			doc.LoadXml("<Item type='Feature License' action='add'/>");
			doc.DocumentElement.SetAttribute("id", id);
			XML.SetItemProperty(doc.DocumentElement, "license_data", encryptedFeatureLicense);

			// Every decrypted field with non-empty text is copied as an item property next to
			// license_data; FeatureLicense later compares these against the decrypted values.
			foreach (XmlNode node in newLicense.ChildNodes)
			{
				string propVal = node.InnerText;
				if (!String.IsNullOrEmpty(propVal))
				{
					XML.SetItemProperty(doc.DocumentElement, node.Name, propVal);
				}
			}
			this.AddItemProxy.AddItem(doc, result);
			// Faults in the add result are thrown as InnovatorServerException.
			if (XML.HasAnyFault(result))
			{
				throw new InnovatorServerException((XmlNode)result);
			}
		}

		/// <summary>
		/// Decrypts the feature license with the public key; one that does not decrypt throws.
		/// Returns the decrypted license.
		/// </summary>
		public string Validate(string license)
		{
			return FeatureLicense.DecryptLicense(license, this.ErrorLookup).OuterXml;
		}

		public IEnumerable<IFeature> GetConsumedFeatures(string arasSessionId)
		{
			if (string.IsNullOrEmpty(arasSessionId))
			{
				throw new ArgumentNullException("arasSessionId");
			}

			//Получаем коллекцию потребленных в текущей сессии лицензий
			List<IFeatureLicense> consumedLicenses = null;
			// A session with nothing consumed gives an empty array. arasSessionId is used as the
			// key as given, without the prefix GetSessionId adds.
			if (!LicenseManager.ConsumedLicensesCollection.TryGetValue(arasSessionId, out consumedLicenses))
			{
				return new IFeature[0];
			}

			// Each consumed license maps to the first tree entry with its feature name, so two
			// licenses for one feature yield that feature twice; a name missing from the tree
			// throws.
			List<IFeature> res = new List<IFeature>(consumedLicenses.Count);
			for (int i = 0; i <= consumedLicenses.Count - 1; i++)
			{
				string r = consumedLicenses[i].FeatureName;
				res.Add(GetFeatureByName(r));
			}
			return res;
		}

		/// <summary>
		/// Returns the first match in tree order, or throws FeatureNotFoundException.
		/// </summary>
		internal IFeature GetFeatureByName(string name)
		{
			IList<IFeature> featureEntries = FFeatureTree.GetFeatureEntries(name);
			if ((featureEntries == null)
				|| (featureEntries.Count == 0))
			{
				throw FeatureNotFoundException.Create(ErrorLookup, name);
			}
			return featureEntries[0];
		}

		public string ConsumeLicense(string featureName)
		{
			if (string.IsNullOrEmpty(featureName))
			{
				throw new ArgumentNullException("featureName");
			}

			var featureEntries = FFeatureTree.GetFeatureEntries(featureName);
			if (featureEntries == null
				|| featureEntries.Count == 0)
			{
				throw FeatureNotFoundException.Create(ErrorLookup, featureName);
			}
			else
			{
				string result;
				//1. Проверяем, может среди запрашиваемых лицензий-фич есть уже потраченные в данной сессии.
				//Таким образом, будем возвращать более старую уже активированную фичу, вместо активации новой 
				foreach (IFeature feature in featureEntries)
				{
					// Pass one returns a license already consumed in this session for any entry of
					// the feature, or for an ancestor it inherits from, so a repeated call does
					// not consume a second license.
					var consumedLicense = GetAlreadyConsumedLicenseInFeatureTree(feature);
					if (consumedLicense != null)
					{
						result = consumedLicense.Id;
						return result;
					}
				}

				// Pass two tries each entry in tree order, collecting validation failures instead
				// of throwing, so a later entry or ancestor can still succeed.
				List<FeatureLicenseValidationException> exceptions = new List<FeatureLicenseValidationException>();
				//2. Если предыдущий шаг не успешен, то идем активировать запрашиваемые лицензии
				foreach (IFeature feature in featureEntries)
				{
					result = ConsumeLicenseInternal(feature, exceptions);
					if (!String.IsNullOrEmpty(result))
					{
						return result;
					}
				}

				//3. В отсутсвии активированных лицензий выбрасываем exception
				if (exceptions.Count > 0)
				{
					// The first validation failure is reported. If none failed, no license was
					// found anywhere along the chains, and FeatureHasNoLicensesException is
					// thrown.
					throw exceptions[0];
				}
				else
				{
					throw FeatureHasNoLicensesException.Create(ErrorLookup, featureName);
				}
			}
		}

		/// <summary>
		/// Tries the licenses of this feature in turn, records the first valid one in the session's
		/// list and returns its id. If none is valid and the feature does not require explicit
		/// activation, it repeats for the parent. In Root &gt; A &gt; B, where B requires explicit
		/// activation, consuming C under B tries C, then B, and stops; consuming B tries only B.
		/// Returns an empty string when the chain yields nothing.
		/// </summary>
		internal string ConsumeLicenseInternal(IFeature feature, List<FeatureLicenseValidationException> exceptions)
		{
			string result = "";
			foreach (IFeatureLicense license in GetFeatureLicenses(feature.Name))
			{
				var lic = license;
				try
				{
					if (lic.IsValid())
					{
						//collect all new consumed lics (which have not been consumed before)
						//так как очередная лицензия прошла валидацию, следовательно добавляем её в коллекцию потребленных
						string sessionId = GetSessionId();
						List<IFeatureLicense> consumedLicenses = null;
						// If another thread adds the session entry first, TryAdd fails and
						// TryGetValue then returns the list actually stored, so the license is not
						// added to a discarded list.
						if (!LicenseManager.ConsumedLicensesCollection.TryGetValue(sessionId, out consumedLicenses))
						{
							consumedLicenses = new List<IFeatureLicense>();
							LicenseManager.ConsumedLicensesCollection.TryAdd(sessionId, consumedLicenses);
							LicenseManager.ConsumedLicensesCollection.TryGetValue(sessionId, out consumedLicenses);
						}
						consumedLicenses.Add(lic);
						result = lic.Id;
						return result;
					}
				}
				catch (FeatureLicenseValidationException e)
				{
					// Only validation failures are collected; any other exception leaves the
					// method.
					exceptions.Add(e);
				}
			}

			if ((String.IsNullOrEmpty(result))
				&& (feature.ParentFeature != null)
				&& (feature.IsRequiredExplicitActivation == false))
			{
				result = ConsumeLicenseInternal(feature.ParentFeature, exceptions);
			}
			return result;
		}

		private IFeatureLicense GetAlreadyConsumedLicenseInFeatureTree(IFeature feature)
		{
			// Returns early when no session at all has consumed a license, skipping the database
			// queries.
			if (LicenseManager.ConsumedLicensesCollection.Count == 0)
			{
				return null;
			}

			// Walks up the same ancestor chain as ConsumeLicenseInternal, querying the licenses at
			// each level.
			var fls = GetFeatureLicenses(feature.Name);
			foreach (var license in fls)
			{
				if (IsLicensenseAlreadyConsumed(license.Id))
				{
					return license;
				}
			}

			var parent = feature.ParentFeature;
			if (parent != null
				&& (feature.IsRequiredExplicitActivation == false))
			{
				return GetAlreadyConsumedLicenseInFeatureTree(parent);
			}
			return null;
		}

		/// <summary>
		/// Checks only the current session's list, matching ids by ordinal comparison.
		/// </summary>
		private bool IsLicensenseAlreadyConsumed(string licenseId)
		{
			//берем дескриптор текущей сессии
			string sId = GetSessionId();

			//пытаемся получить лицензии, потраченные в этой сессии
			List<IFeatureLicense> consumedLicenses = null;
			if (!LicenseManager.ConsumedLicensesCollection.TryGetValue(sId, out consumedLicenses))
			{
				return false;
			}
			return consumedLicenses.Any(featureLicense => String.Equals(licenseId, featureLicense.Id, StringComparison.Ordinal));
		}

		internal static XmlDocument Decrypt(string encryptedData)
		{
			XmlDocument license = XML.CreateNewXMLDocument();
			CryptoManager crypto = CryptoManager.GetCryptoManager();
			// Decrypts with the public key; the result must be XML text for LoadXml.
			string featureLicense = crypto.DecryptWithPublicKey(encryptedData);
			// A null resolver keeps LoadXml from fetching external DTDs or entities.
			license.XmlResolver = null;
			license.LoadXml(featureLicense);
			return license;
		}

		internal IEnumerable<IFeatureLicense> GetFeatureLicenses(string featureName)
		{
			Dictionary<string, IFeatureLicense> fLicenses = new Dictionary<string, IFeatureLicense>();
			XmlDocument itemNd = XML.CreateNewXMLDocument("<Item type='Feature License' action='get' />");
			XML.SetItemProperty(itemNd.DocumentElement, "feature", featureName);

			// The Administrators identity is held only for the item query. It is revoked in
			// finally only when GrantIdentity returned true, so an identity the caller already
			// held stays in place.
			bool adminWasGranted = false;
			Identity admin = Identity.GetById(SysIdentities.Administrators);
			try
			{
				adminWasGranted = SecurityPermissions.GrantIdentity(admin);
				XmlDocument resultsXmlDoc = GetItemProxy.GetItemInternal(itemNd);
				// A fault result yields an empty collection instead of an error.
				if (!XML.HasAnyFault(resultsXmlDoc))
				{
					XmlNodeList lst = resultsXmlDoc.SelectNodes(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Feature License']");
					for (int i = 0; i <= lst.Count - 1; i++)
					{
						// Each item is decrypted and checked, and a duplicate activation key
						// throws; either failure ends the whole lookup.
						IFeatureLicense license = new FeatureLicense(InnovatorDatabase, InnovatorVariables, ErrorLookup, lst[i]);
						//Обрабатывается исключительная ситуация, когда не одна, а две лицензии имеют одинаковый `ActivationKey`. Тогда выбрасывается соответствующее исключение
						if (!fLicenses.ContainsKey(license.ActivationKey))
							fLicenses.Add(license.ActivationKey, license);
						else throw FeatureLicenseIsNotUniqueException.Create(ErrorLookup,
							new FailedItemDetails("Property", CriteriaType.ActivationKey, license.FeatureName));
						// The feature name inside the decrypted license must match the requested
						// name exactly, so a license stored under another feature is rejected.
						if (string.Equals(featureName, license.FeatureName, System.StringComparison.Ordinal) == false)
						{
							throw FeatureLicenseVerificationException.Create(
								this._errorLookup,
								new FailedLicenseDetails(license, "FeatureName"));
						}
					}
				}
			}
			finally
			{
				if (adminWasGranted)
				{
					SecurityPermissions.RevokeIdentity(admin);
				}
			}
			// Keyed by activation key, so each returned license has a distinct key.
			return fLicenses.Values;
		}

		/// <summary>
		/// Key format for ConsumedLicensesCollection: session id abc gives aras_user_abc.
		/// </summary>
		private string GetSessionId()
		{
			return "aras_user_" + InnovatorSession.ArasSessionId;
		}

		/// <summary>
		/// For super users only: reports this server's current values under the same element names
		/// the license restrictions read. The result is a run of sibling elements with no root
		/// element, and values are inserted without XML escaping.
		/// </summary>
		internal string GetServerInfo()
		{
			this.SecurityPermissions.ThrowErrorIfNotSuperUser(this.ErrorLookup, "GetServerInfo", true);

			string frameworkLicenseKey = InnovatorVariables.GetFrameworkLicenseKey();
			string serverName = InnovatorVariables.GetServerName();
			string serverLocale = InnovatorVariables.GetServerLocale(false);
			string macAddress = License.LicenseMacAddress;
			string dbServerName = InnovatorDatabase.DatabaseServerName;
			string dbEngEdition = InnovatorDatabase.EngineEdition;

			return String.Concat(new[]
			{
				"<framework_license_key>", frameworkLicenseKey,
				"</framework_license_key><innovator_server_name>", serverName,
				"</innovator_server_name><innovator_server_locale>", serverLocale,
				"</innovator_server_locale><mac_address>", macAddress,
				"</mac_address><database_server_name>", dbServerName,
				"</database_server_name><database_engine_edition>", dbEngEdition,
				"</database_engine_edition>"
			});
		}

		/// <summary>
		/// Takes the proxies, database, session and variables from the call context and creates its
		/// own SecurityPermissions.
		/// </summary>
		internal LicenseManager(CallContext callContext)
		{
			AddItemProxy = callContext.AddItem;
			DeleteItemProxy = callContext.DeleteItem;
			ErrorLookup = callContext.ErrorLookup;
			GetItemProxy = callContext.GetItem;
			InnovatorDatabase = callContext.DB.GetDatabase();
			InnovatorSession = callContext.SessionII;
			InnovatorVariables = callContext.Variables;
			SecurityPermissions = new SecurityPermissions();
		}

		/// <summary>
		/// Leaves every dependency null; they must be set through the properties before use.
		/// </summary>
		internal LicenseManager()
		{
		}
	}
}
