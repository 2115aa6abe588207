/*
 * Exposes the id of the source file and a user data string, both read-only.
 */
namespace Aras.ConversionFramework.Converter
{
	public interface IConversionTask
	{
		string FileID { get; }
		string UserData { get; }
	}
}
