namespace Aras.IOME.Licensing
{
	/// <summary>
	/// The server's feature-licence service as a connection hands it to Innovator.ConsumeLicense.
	/// It lives beside ServerConnectionBase, whose GetLicenseManagerWebService returns it; the
	/// server implements it (Aras.Server.Licensing.LicenseManagerWebService).
	/// </summary>
	public interface ILicenseManagerWebService
	{
		string ConsumeLicense(string featureName);

		void ReleaseLicense(string id);

		string GetServerInfo();

		string GetFeatureTree();

		void UpdateFeatureTree(string encryptedFeatureTree);

		void ImportFeatureLicense(string encryptedFeatureLicense);
	}
}
