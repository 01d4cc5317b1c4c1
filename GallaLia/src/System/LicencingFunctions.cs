/*
 * Asks the server to update licences and returns its JSON reply as a string map. Errors pass
 * through as untranslated WebException.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia.System
{
	public class LicencingFunctions
	{
		public static async Task<Dictionary<string, string>> UpdateLicences(NetworkInfo networkInfo)
		{
			return await Helpers.RunWebRequestAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "Licence/AutoUpdate", true));
		}
	}
}
