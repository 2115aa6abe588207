/*
 * Pairs the id of an uploaded converted file with the kind string a converter gave it.
 */
namespace Aras.ConversionFramework.Converter
{
	public class FileConversionResult
	{
		public FileConversionResult(string fileID, string kind)
		{
			FileID = fileID;
			Kind = kind;
		}

		public FileConversionResult()
		{

		}

		public string FileID { get; set; }
		public string Kind { get; set; }
	}
}
