/*
 * Asks the server whether an event is permanent, offering async and blocking forms that build the
 * same GET path from the event id and read the reply as a bool.
 */
using System;
using System.Threading.Tasks;

namespace GallaLia.Events
{
    public static class PermanentEventFunctions
    {
        public static async Task<bool> IsPermanentEventAsync(NetworkInfo networkInfo, Guid eventId)
        {
            var cmd = $"events/IsPermanentEvent/{eventId}";
            return await Helpers.GetResultAsync<bool>(Helpers.CreateWebRequest(networkInfo, "GET", cmd, true));
        }

        public static bool IsPermanentEvent(NetworkInfo networkInfo, Guid eventId)
        {
            var cmd = $"events/IsPermanentEvent/{eventId}";
            // This uses the same path as the async version, and only the result call differs, so a
            // route change must be made in both.
            return Helpers.GetResult<bool>(Helpers.CreateWebRequest(networkInfo, "GET", cmd, true));
        }
    }
}
