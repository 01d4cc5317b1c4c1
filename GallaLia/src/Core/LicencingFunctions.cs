/*
 * Turns RFID or barcode use on and off for a set of cores by sending their IDs through one shared
 * PATCH helper. The four public methods differ only in the endpoint name they pass, and each
 * returns whether the server replied with status OK.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;

namespace GallaLia.Core
{
    public static class LicencingFunctions
    {
        public static bool EnableRFIDInUseCoresByIDAsync(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericPatchWebRequest(networkInfo, ids, "EnableRFIDInUseCoresByIDAsync");
        }

        public static bool DisableRFIDInUseCoresByIDAsync(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericPatchWebRequest(networkInfo, ids, "DisableRFIDInUseCoresByIDAsync");
        }

        public static bool EnableBarcodeInUseCoresByIDAsync(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericPatchWebRequest(networkInfo, ids, "EnableBarcodeInUseCoresByIDAsync");
        }

        public static bool DisableBarcodeInUseCoresByIDAsync(NetworkInfo networkInfo, IEnumerable<Guid> ids)
        {
            return RunGenericPatchWebRequest(networkInfo, ids, "DisableBarcodeInUseCoresByIDAsync");
        }

        private static bool RunGenericPatchWebRequest(NetworkInfo networkInfo, IEnumerable<Guid> ids, string endpoint)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PATCH", endpoint, true);
            Helpers.WriteToWebRequest(request, ids);
            // Only the status code is read, not a reply body; any other status, including another
            // success code such as 204, yields false.
            var result = Helpers.RunWebRequest(request);
            return result == HttpStatusCode.OK;
        }
    }
}
