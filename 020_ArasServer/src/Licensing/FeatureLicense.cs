/*
 * Builds a feature license from a Feature License item node. It decrypts the item's license_data
 * property, reads the license fields from the decrypted XML, and checks each one against the plain
 * copy on the item, so the two cannot differ. It then turns the decrypted fields into an ordered
 * list of restriction objects. IsValid walks that list in order and reports the first restriction
 * that is not complete. LicenseManager also calls DecryptLicense on its own, to check and read
 * licenses that are imported or validated.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Xml;
using System.Globalization;
using System.Linq;

using Aras.Server.Security;
using Aras.Server.Core;

namespace Aras.Server.Licensing
{
	[Serializable]
	internal class FeatureLicense : IFeatureLicense
	{
		private readonly string _id;
		private readonly string _featureName;
		private readonly string _activationKey;
		/// <summary>
		/// Used only to build the FrameworkLicenseKeyRestriction and to compare against the plain
		/// item value.
		/// </summary>
		private readonly string _frameworkLicenseKey;
		/// <summary>
		/// Used to build the exceptions thrown by the constructor checks and by IsValid.
		/// </summary>
		private readonly IErrorLookup _errorLookup;
		/// <summary>
		/// Filled once by the constructor; its order is the order in which IsValid checks the
		/// restrictions.
		/// </summary>
		private readonly List<IRestriction> _restrictions;
		private readonly EnforcementMode _enforcementMode;
		#region IFeatureLicense members

		public string ActivationKey
		{
			get
			{
				return _activationKey;
			}
		}

		public string FeatureName
		{
			get
			{
				return _featureName;
			}
		}

		public EnforcementMode EnforcementMode
		{
			get
			{
				return _enforcementMode;
			}
		}

		/// <summary>
		/// Returns the internal list itself, so the caller sees exactly what IsValid checks.
		/// </summary>
		public IEnumerable<IRestriction> GetRestrictions()
		{
			return _restrictions;
		}

		public string Id
		{
			get
			{
				return _id;
			}
		}

		/// <summary>
		/// Checks restrictions in list order and throws for the first one whose Complete() is false
		/// while EnforcementMode is Error, with that restriction in the details. In any other mode
		/// such restrictions are skipped and the result is true, so the method never returns false.
		/// </summary>
		public bool IsValid()
		{
			IEnumerable<IRestriction> restrictions = GetRestrictions();
			for (int i = 0; i <= restrictions.Count() - 1; i++)
			{
				IRestriction restriction = restrictions.ElementAt(i);
				if (!(restriction.Complete())
					&& (EnforcementMode == Licensing.EnforcementMode.Error))
				{
					throw FeatureLicenseValidationException.Create(_errorLookup, new FailedLicenseDetails(this, restriction));
				}
			}
			return true;
		}
		#endregion

		internal FeatureLicense(IInnovatorDatabase innovatorDatabase, IVariables innovatorVariables, IErrorLookup errorLookup, XmlNode featureLicenseNd)
		{
			if (featureLicenseNd == null)
			{
				throw new ArgumentNullException("featureLicenseNd");
			}
			this._restrictions = new List<IRestriction>();
			this._errorLookup = errorLookup;
			// The id attribute is optional and is used only to name the item if decryption fails.
			string idLicense = null;
			if (featureLicenseNd.Attributes["id"] != null)
				idLicense = featureLicenseNd.Attributes["id"].Value;
			// Throws if license_data is empty or does not decrypt; every field below is read from
			// the decrypted node.
			XmlNode fLicenseNode = DecryptLicense(XML.GetNodeElement(featureLicenseNd, "license_data"), this._errorLookup, idLicense);
			this._id = XML.GetNodeElement(fLicenseNode, "id");
			this._featureName = XML.GetNodeElement(fLicenseNode, "feature");
			this._activationKey = XML.GetNodeElement(fLicenseNode, "activation_key");
			this._frameworkLicenseKey = XML.GetNodeElement(fLicenseNode, "framework_license_key");

			// Each public field must equal the decrypted one under ordinal comparison. For
			// example, a plain feature value changed on the item without re-encrypting makes the
			// second check throw FeatureLicenseVerificationException.
			this.CheckThatPublicLicenseValueTheSameAsEncrypted(this._id, "id", featureLicenseNd);
			this.CheckThatPublicLicenseValueTheSameAsEncrypted(this._featureName, "feature", featureLicenseNd);
			this.CheckThatPublicLicenseValueTheSameAsEncrypted(this._activationKey, "activation_key", featureLicenseNd);
			this.CheckThatPublicLicenseValueTheSameAsEncrypted(this._frameworkLicenseKey, "framework_license_key", featureLicenseNd);

			string enfrcMode = XML.GetNodeElement(fLicenseNode, "enforcement_mode");
			if (enfrcMode.ToLower(CultureInfo.InvariantCulture) == "error")
			{
				this._enforcementMode = Licensing.EnforcementMode.Error;
			}
			else
			{
				this._enforcementMode = Licensing.EnforcementMode.Error;
			}

			// The framework license key restriction is always added first, so it is the first one
			// IsValid checks.
			_restrictions.Add(new FrameworkLicenseKeyRestriction(this._frameworkLicenseKey, innovatorVariables));
			// Server name, locale and MAC address checks apply only when the license type is not
			// Verified, and each one only when the license sets that field.
			if (innovatorVariables.GetLicenseType() != Enums.LicenseType.Verified)
			{
				string innovatorServerName = XML.GetNodeElement(fLicenseNode, "innovator_server_name");
				if (!String.IsNullOrEmpty(innovatorServerName))
				{
					_restrictions.Add(new ServerNameRestriction(innovatorServerName, innovatorVariables));
				}

				string innovatorServerLocale = XML.GetNodeElement(fLicenseNode, "innovator_server_locale");
				if (!String.IsNullOrEmpty(innovatorServerLocale))
				{
					_restrictions.Add(new ServerLocaleRestriction(innovatorServerLocale, innovatorVariables));
				}

				string macAddress = XML.GetNodeElement(fLicenseNode, "mac_address");
				if (!String.IsNullOrEmpty(macAddress))
				{
					_restrictions.Add(new ServerMacAddressRestriction(License.GetMacAddresses(), macAddress));
				}
			}

			// Date, user count and database restrictions are always added, even when their field
			// is empty; each restriction class decides how to treat an empty value.
			_restrictions.Add(new StartDateRestriction(XML.GetNodeElement(fLicenseNode, "start_date")));
			_restrictions.Add(new ExpirationDateRestriction(XML.GetNodeElement(fLicenseNode, "expiration_date")));
			_restrictions.Add(new ConcurrentUserCountRestriction(this.Id, XML.GetNodeElement(fLicenseNode, "concurrent_user_count")));
			_restrictions.Add(new TotalUserCountRestriction(innovatorDatabase, innovatorVariables, XML.GetNodeElement(fLicenseNode, "total_users")));
			string namedUserList = XML.GetNodeElement(fLicenseNode, "named_user_list");
			if (!String.IsNullOrEmpty(namedUserList))
			{
				// The login name is taken when the license object is built, so the check refers to
				// the caller at that moment.
				_restrictions.Add(new NamedUserListRestriction(innovatorVariables.GetLoginName(), namedUserList));
			}
			_restrictions.Add(new DatabaseServerNameRestriction(innovatorDatabase, XML.GetNodeElement(fLicenseNode, "database_server_name")));
			_restrictions.Add(new DatabaseServerEngineEditionRestriction(innovatorDatabase, XML.GetNodeElement(fLicenseNode, "database_engine_edition")));

		}

		/// <summary>
		/// Compares a decrypted value with the element of the same name on the plain item.
		/// String.Equals treats null as equal to null but different from an empty string, and any
		/// mismatch throws with propertyName in the details.
		/// </summary>
		internal void CheckThatPublicLicenseValueTheSameAsEncrypted(string expected, string propertyName, XmlNode featureLicenseNd)
		{
			string actual = XML.GetNodeElement(featureLicenseNd, propertyName);
			if (!String.Equals(expected, actual, StringComparison.Ordinal))
			{
				throw FeatureLicenseVerificationException.Create(
					this._errorLookup,
					new FailedLicenseDetails(this, propertyName));
			}
		}

		/// <summary>
		/// Overload for callers with no item id; a decryption error then carries no item details.
		/// </summary>
		internal static XmlNode DecryptLicense(string licenseData, IErrorLookup errorLook)
		{
			return DecryptLicense(licenseData, errorLook, null);
		}

		internal static XmlNode DecryptLicense(string licenseData, IErrorLookup errorLook, string idLicense)
		{
			// Null, empty or whitespace-only input throws ArgumentException before any decryption
			// is tried.
			if (String.IsNullOrWhiteSpace(licenseData))
			{
				throw new ArgumentException("Feature license cannot be empty.");
			}
			XmlDocument fLicenseXml = null;
			try
			{
				fLicenseXml = LicenseManager.Decrypt(licenseData);
			}
			catch (Exception)
			{
				// Any failure to decrypt or parse becomes FeatureLicenseDecryptException, naming
				// the item id when one was given; the caught exception is not passed on.
				if (idLicense != null)
					throw FeatureLicenseDecryptException.Create(errorLook, new FailedItemDetails("Property", CriteriaType.Id, idLicense));
				else
					throw FeatureLicenseDecryptException.Create(errorLook, null);
			}
			// Returns the root element of the decrypted document, whose child elements hold the
			// license fields.
			return fLicenseXml.DocumentElement;
		}
	}
}
