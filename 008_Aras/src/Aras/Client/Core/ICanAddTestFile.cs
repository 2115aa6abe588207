/*
 * Builder step whose AddTestFile returns IAddTestFile, and which can also finish through the
 * inherited Build.
 */
namespace Aras.Client.Core
{
	public interface ICanAddTestFile : IBuild
	{
		IAddTestFile AddTestFile(string fileName);
	}
}
