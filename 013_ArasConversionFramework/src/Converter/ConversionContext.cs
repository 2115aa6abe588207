/*
 * Bundles the server connection, the task that names the source file and the temp folder path, so
 * a converter gets them as one argument.
 */
using Aras.IOM;

namespace Aras.ConversionFramework.Converter
{

	public class ConversionContext
	{
		/// <summary>
		/// No argument is checked, so null values are stored as given.
		/// </summary>
		public ConversionContext(IServerConnection connection, IConversionTask conversionTask, string conversionTempFolder)
		{
			Connection = connection;
			ConversionTask = conversionTask;
			ConversionTempFolder = conversionTempFolder;
		}

		public IConversionTask ConversionTask { get; private set; }
		public string ConversionTempFolder { get; private set; }
		public IServerConnection Connection { get; private set; }
	}
}
