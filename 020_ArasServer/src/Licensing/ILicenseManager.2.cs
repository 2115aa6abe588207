/*
 * License management covers consuming and releasing licenses, listing the features a session has
 * consumed, reading and updating the feature tree, importing a license and validating one. String
 * parameters and results are used throughout.
 */
using System.Collections.Generic;

namespace Aras.Server.Licensing
{
	internal interface ILicenseManager
	{
		string ConsumeLicense(string featureName);
		void ReleaseLicense(string id);
        IEnumerable<IFeature> GetConsumedFeatures(string arasSessionId);
        string GetFeatureTree();
        void UpdateFeatureTree(string encryptedFeatureTree);
        void ImportFeatureLicense(string encryptedFeatureLicense);
        string Validate(string license);
	}
}
