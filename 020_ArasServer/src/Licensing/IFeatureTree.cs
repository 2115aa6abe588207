using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Licensing
{
  /// <summary> The <see cref="IFeatureTree"/> interface. </summary>
  internal interface IFeatureTree
  {
    /// <summary> Gets the feature entries. </summary>
    /// <param name="featureName"> Name of the feature. </param>
    /// <returns>The feature entries.</returns>
    List<IFeature> GetFeatureEntries(string featureName);

    /// <summary>Gets encrypted feature tree.</summary>
    /// <returns>The encrypted feature tree.</returns>
    XmlDocument GetEncryptedFeatureTree();

    /// <summary>Updates the feature tree.</summary>
    /// <param name="encryptedFeatureTree"> The xml.</param>
    void UpdateFeatureTree(string encryptedFeatureTree);
  }
}
