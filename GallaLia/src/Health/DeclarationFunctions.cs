/*
 * Sends PUT requests that decline a health declaration on a named core, either for a visitor in
 * general or for one prebooked visit, and returns the server's string-to-string reply.
 */
using System.Collections.Generic;

namespace GallaLia.Health
{
    public static class DeclarationFunctions
    {
        public static Dictionary<string, string> VisitorHealthDeclineOnCore(NetworkInfo networkInfo, string coreName)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", $"HealthDeclaration/Core/Decline/{coreName}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> PrebookedHealthDeclineOnCore(NetworkInfo networkInfo, string coreName, string prebookedId)
        {
            // The prebooked id becomes an extra path segment after the core name, and both values
            // are placed in the path as given, without encoding.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", $"HealthDeclaration/Core/Decline/{coreName}/{prebookedId}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }
    }
}
