/*
 * Asks the server, asynchronously, whether a prebooked visitor has signed in before, with the
 * prebook id placed in the middle of the path.
 */
using System;
using System.Threading.Tasks;

namespace GallaLia.People
{
    public class PrebookVisitorFunctions
    {
        public static async Task<bool> HasPreviousSignIns(NetworkInfo networkInfo, Guid prebookId)
        {
            var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", $"PrebookedVisitor/{prebookId}/HasPreviousSignIns", true);

            return await Helpers.GetResultAsync<bool>(httpWebRequest);
        }
    }
}
