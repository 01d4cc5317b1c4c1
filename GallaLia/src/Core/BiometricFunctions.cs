/*
 * Registers a biometric core with the server by hardware ID and returns the boolean the server
 * sends back.
 */
using System.Net.Http;

namespace GallaLia.Core
{
    public static class BiometricFunctions
    {
        public static bool CoreRegistration(NetworkInfo networkInfo, string hardwareID)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "Biometric/Core/Register/" + hardwareID, true);
            var result = Helpers.GetResult<bool>(request);
            return result;
        }
    }
}
