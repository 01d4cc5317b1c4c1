/*
 * Carries the connection settings that every Helpers request builder reads. baseUrl is the URL
 * prefix, and proxyInfo, when present with an address, sends requests through a proxy.
 */
namespace GallaLia
{
	public class NetworkInfo
	{
		public string baseUrl { get; set; }
		public string userName { get; set; }
		public string userPassword { get; set; }
		public string partnerId { get; set; }
		public Proxy proxyInfo { get; set; }
		public string securityToken { get; set; }
	}

	public class Proxy
	{
		public string address { get; set; }
		public int portNumber { get; set; }
		public string userName { get; set; }
		public string userPassword { get; set; }
	}
}
