/*
 * Queries the server for the external address and for datastore addresses, each in sync and async
 * form. Both go through RunWebRequest, so errors arrive as raw WebException.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia.System
{
	public class NetworkFunctions
	{
		/// <summary>
		/// The body is parsed as JSON into a string, so it must arrive as a quoted JSON string, not
		/// bare text.
		/// </summary>
		public static string GetExternalAddress(NetworkInfo networkInfo)
		{
			return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "GET", "GetExternalAddress", true));
		}

		public static async Task<string> GetExternalAddressAsync(NetworkInfo networkInfo)
		{
			return await Helpers.RunWebRequestAsync<string>(Helpers.CreateWebRequest(networkInfo, "GET", "GetExternalAddress", true));
		}

		public static Dictionary<string, List<string>> GetDatastoreAddress(NetworkInfo networkInfo)
		{
			return Helpers.RunWebRequest<Dictionary<string, List<string>>>(Helpers.CreateWebRequest(networkInfo, "GET", "DatastoreAddress", true));
		}

		public static async Task<Dictionary<string, List<string>>> GetDatastoreAddressAsync(NetworkInfo networkInfo)
		{
			return await Helpers.RunWebRequestAsync<Dictionary<string, List<string>>>(Helpers.CreateWebRequest(networkInfo, "GET", "DatastoreAddress", true));
		}
	}
}
