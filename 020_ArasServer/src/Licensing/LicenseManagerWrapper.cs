/*
 * Adapts a validate method found by reflection to ILicenseManager; only Validate works, and every
 * other member throws NotImplementedException. Validate invokes the method with the license id and
 * returns its result as text, or null.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Aras.Server.Licensing {
	class LicenseManagerWrapper : ILicenseManager {
		/// <summary>
		/// Created lazily on the first Validate call for an instance method, then reused.
		/// </summary>
		private object _instance;
		private readonly MethodInfo _validateMethod;

		internal LicenseManagerWrapper(MethodInfo validateMethod) {
			_validateMethod = validateMethod;
		}

		private object GetInstanceToRunValidateMethodOn() {
			if (_validateMethod.IsStatic) {
				return null;
			}

			// Needs a public parameterless constructor on the declaring type; without one
			// GetConstructor returns null and the Invoke call fails.
			return _instance ?? (_instance = _validateMethod.DeclaringType.GetConstructor(Type.EmptyTypes).Invoke(null));
		}

		#region Implementation of ILicenseManager

		public string Validate(string licenseId) {
			var instanceToRunValidateMethodOn = GetInstanceToRunValidateMethodOn();
			var result = _validateMethod.Invoke(instanceToRunValidateMethodOn, new object[] {licenseId});
			return result == null ? null : result.ToString();
		}

		public string ConsumeLicense(string licenseId) {
			throw new NotImplementedException();
		}

		public void ReleaseLicense(string licenseId) {
			throw new NotImplementedException();
		}

		public IEnumerable<IFeature> GetConsumedFeatures(string arasSessionId) {
			throw new NotImplementedException();
		}

		public string GetFeatureTree() {
			throw new NotImplementedException();
		}

		public void UpdateFeatureTree(string encryptedFeatureTree) {
			throw new NotImplementedException();
		}

		public void ImportFeatureLicense(string encryptedFeatureLicense) {
			throw new NotImplementedException();
		}

		#endregion
	}
}
