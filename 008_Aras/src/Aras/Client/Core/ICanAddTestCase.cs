/*
 * Builder step: AddTestCase leads to ICanAddTest, and the inherited Build can end the chain here.
 */
namespace Aras.Client.Core
{
	public interface ICanAddTestCase : IBuild
	{
		ICanAddTest AddTestCase(string testCaseName);
	}
}
