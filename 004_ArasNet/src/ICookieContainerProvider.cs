/*
 * Supplies the cookie container that ApplicationRequestProvider attaches to HTTP requests.
 */
using System.Net;

namespace Aras.Net
{
	public interface ICookieContainerProvider
	{
		CookieContainer CookieContainer { get; }
	}
}
