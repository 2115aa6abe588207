/*
 * The feature tree is read back as an encrypted XmlDocument, but it is updated from an encrypted
 * string.
 */
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Licensing
{
    internal interface IFeatureTree
    {
        List<IFeature> GetFeatureEntries(string featureName);
        XmlDocument GetEncryptedFeatureTree();
        void UpdateFeatureTree(string encryptedFeatureTree);
    }
}
