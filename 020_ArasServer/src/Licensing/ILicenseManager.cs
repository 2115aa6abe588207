using System.Collections.Generic;

namespace Aras.Server.Licensing
{
  /// <summary> The <see cref="ILicenseManager"/> interface. </summary>
  internal interface ILicenseManager
  {
    /// <summary>Consumes the license of the specified feature name.</summary>
    /// <param name="featureName"> The feature name. </param>
    /// <returns>The license identifier.</returns>
    string ConsumeLicense(string featureName);

    /// <summary>Releases the license of the specified identifier.</summary>
    /// <param name="id"> The identifier. </param>
    void ReleaseLicense(string id);

    /// <summary>Gets the consumed features for the specified session identifier.</summary>
    /// <param name="arasSessionId"> The aras session identifier. </param>
    /// <returns>The consumed features.</returns>
    IEnumerable<IFeature> GetConsumedFeatures(string arasSessionId);

    /// <summary>Gets the feature tree.</summary>
    /// <returns>The feature tree.</returns>
    string GetFeatureTree();

    /// <summary>Updates the feature tree.</summary>
    /// <param name="encryptedFeatureTree"> The xml.</param>
    void UpdateFeatureTree(string encryptedFeatureTree);

    /// <summary>Imports the feature license.</summary>
    /// <param name="encryptedFeatureLicense"> The encrypted feature license.</param>
    void ImportFeatureLicense(string encryptedFeatureLicense);

    /// <summary>Validates the specified license.</summary>
    /// <param name="license"> The encrypted feature license.</param>
    /// <returns>The license.</returns>
    string Validate(string license);
  }
}
