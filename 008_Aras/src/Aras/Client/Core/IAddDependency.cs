namespace Aras.Client.Core
{
	/// <summary>
	/// Builder step after a dependency: another dependency, a test, a test case, or build.
	/// </summary>
	public interface IAddDependency : ICanAddDependency, ICanAddTest, ICanAddTestCase, IBuild
	{
	}
}
