/*
 * Fetches a login token map from System/GetStoreLoginToken using the credential headers. Errors
 * arrive as untranslated WebException.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia
{
	public static class SystemFunctions
	{
		public static async Task<Dictionary<string, string>> GetStoreLoginToken(NetworkInfo networkInfo)
		{
			return await Helpers.RunWebRequestAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", $"System/GetStoreLoginToken", true));
		}
	}
}
