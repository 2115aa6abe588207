/*
 * Builder step: AddTest leads to ICanAddTestFile, and the inherited Build can end the chain here.
 */
namespace Aras.Client.Core
{
	public interface ICanAddTest : IBuild
	{
		ICanAddTestFile AddTest(string testName);
	}
}
