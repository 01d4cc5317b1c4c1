/*
 * Lists users in sync and async form through GetResult, so 401 and 500 replies become typed
 * exceptions. The flag goes into the path in its string form, so false gives
 * GetAllNorleTraUsers/False.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia.Users
{
	public static class NorleTraUserFunctions
	{
		public static async Task<List<SelvoNia.Structures.NorleTraUser>> GetAllNorleTraUsersAsync(NetworkInfo networkInfo, bool IncludeDisabled)
		{
			return await Helpers.GetResultAsync<List<SelvoNia.Structures.NorleTraUser>>(Helpers.CreateWebRequest(networkInfo, "GET", $"GetAllNorleTraUsers/{IncludeDisabled}", true));
		}

		public static List<SelvoNia.Structures.NorleTraUser> GetAllNorleTraUsers(NetworkInfo networkInfo, bool IncludeDisabled)
		{
			return Helpers.GetResult<List<SelvoNia.Structures.NorleTraUser>>(Helpers.CreateWebRequest(networkInfo, "GET", $"GetAllNorleTraUsers/{IncludeDisabled}", true));
		}
	}
}
