/*
 * Supplies Security web service proxies, which callers here dispose after each use.
 */
namespace SecurityLib.Interfaces
{
	public interface ISecurityWSProvider
	{
		SecurityLib.Proxy.Security.Security SecurityWS { get; }
	}
}
