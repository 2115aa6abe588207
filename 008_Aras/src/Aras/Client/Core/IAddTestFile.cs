namespace Aras.Client.Core
{
	/// <summary>
	/// Builder step after a test file: another file, a dependency, a test, a test case, or build.
	/// </summary>
	public interface IAddTestFile : ICanAddTestFile, ICanAddDependency, ICanAddTest, ICanAddTestCase, IBuild
	{
	}
}
