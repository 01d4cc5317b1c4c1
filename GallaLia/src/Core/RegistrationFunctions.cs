/*
 * Handles core registration and lookup against the server. The permission set configuration and
 * the master machine check each come as a synchronous and an async version; the two build
 * identical requests and differ only in whether the reply is awaited. These four calls omit the
 * trailing true argument that every other request in this class passes to CreateWebRequest.
 * Register and the two lookups return RegisteredCore data.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace GallaLia.Core
{
    public static class RegistrationFunctions
    {
        public static async Task<bool> ConfigureCorePermissionSetAsync(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "ConfigureCorePermissionSet");
            var result = await Helpers.GetResultAsync<bool>(request);
            return result;
        }
        /// <summary>
        /// Builds the same GET as the async version above but reads the reply with GetResult
        /// instead of awaiting it.
        /// </summary>
        public static bool ConfigureCorePermissionSet(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "ConfigureCorePermissionSet");
            var result = Helpers.GetResult<bool>(request);
            return result;
        }

        public static async Task<bool> IsMasterMachineAsync(NetworkInfo networkInfo, List<string> ipAddresses)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "IsMasterMachine");
            // The value returned by WriteToWebRequest is passed straight to GetResultAsync, so
            // writing the address list and reading the reply happen in one expression.
            var result = await Helpers.GetResultAsync<bool>(Helpers.WriteToWebRequest(request, ipAddresses));
            return result;
        }

        public static bool IsMasterMachine(NetworkInfo networkInfo, List<string> ipAddresses)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "IsMasterMachine");
            var result = Helpers.GetResult<bool>(Helpers.WriteToWebRequest(request, ipAddresses));
            return result;
        }

        public static SelvoNia.RegisteredCore Register(NetworkInfo networkInfo, string hardwareID, string name, string locationName)
        {
            // Name and location go into the path escaped, so a slash in either stays inside its
            // own segment.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", string.Format("RegisterCore/{0}/{1}/{2}", hardwareID, ClientFunctions.EscapePathSegment(name), ClientFunctions.EscapePathSegment(locationName)), true);
            var result = Helpers.GetResult<SelvoNia.RegisteredCore>(request);
            return result;
        }

        public static SelvoNia.RegisteredCore GetRegisteredCoreByID(NetworkInfo networkInfo, Guid id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("GetRegisteredCoreByID/{0}", id), true);
            var result = Helpers.GetResult<SelvoNia.RegisteredCore>(request);
            return result;
        }

        public static IList<SelvoNia.RegisteredCore> GetAllRegisteredCores(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "GetAllRegisteredCores", true);
            // The reply is deserialized as a List and handed back through the IList interface.
            var result = Helpers.GetResult<List<SelvoNia.RegisteredCore>>(request);
            return result;
        }
    }
}
