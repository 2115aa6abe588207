/*
 * Common final step of the test configuration builder chain: Build returns an
 * IncludeTestsConfigBuilder.
 */
namespace Aras.Client.Core
{
	public interface IBuild
	{
		IncludeTestsConfigBuilder Build();
	}
}
