/*
 * Builder step whose AddDependency returns IAddDependency, and which can also finish through the
 * inherited Build.
 */
namespace Aras.Client.Core
{
	public interface ICanAddDependency : IBuild
	{
		IAddDependency AddDependency(string dependencyName);
	}
}
