/*
 * Calls the central server's routes for syncing records, scan info, satellite info, rejected
 * records and satellite messages. Each method builds a request through Helpers.CreateWebRequest
 * with an HTTP verb and a route under NorleTraCentral, optionally writes a body, then reads a
 * typed result. Read-style calls carry their arguments in the URL, either as path segments or as a
 * query string made by Helpers.QueryBuilder. Write-style calls send the argument as the request
 * body first, and only then read the result. Async methods use GetResultAsync and blocking methods
 * use GetResult or RunWebRequest, and the class keeps no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using SelvoNia.Structures;
// ReSharper disable MemberHidesStaticFromOuterClass

namespace GallaLia.Central
{
    /// <summary>
    /// Thin static wrappers over the central server's NorleTraCentral routes. Every request is built
    /// by Helpers.CreateWebRequest with its last argument true, and each method returns whatever
    /// the server result deserialises to.
    /// </summary>
    public sealed class ClientFunctions
    {
        // Synchronisation Functions -------------------------------------------------------------------------------------
        public static async Task<DBSExtendedRecord> GetDbsRecordAsync(NetworkInfo networkInfo, string id, bool addToLocalDB)
        {
            string urlPath;

            // The bool is interpolated with bool.ToString, so the last segment is "True" or
            // "False"; id is inserted as given, with no escaping.
            urlPath = $"NorleTraCentral/GetDbsRecord/{id}/{addToLocalDB}";
            var request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return await Helpers.GetResultAsync<DBSExtendedRecord>(request);
        }

        /// <summary>
        /// Same route and result as GetDbsRecordAsync, but it returns the helper's task without
        /// awaiting it, so an exception thrown while building the request reaches the caller
        /// directly instead of surfacing when the task is awaited.
        /// </summary>
        public static Task<DBSExtendedRecord> GetDbsRecord(
            NetworkInfo networkInfo,
            string id,
            bool addToLocalDB)
        {
            string urlPath;

            urlPath = $"NorleTraCentral/GetDbsRecord/{id}/{addToLocalDB}";
            var request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return Helpers.GetResultAsync<DBSExtendedRecord>(request);
        }

        public static async Task<List<DBSExtendedRecord>> CollectLocalDBSRecordsAsync(
            NetworkInfo networkInfo,
            bool includeStaff,
            bool includeNonStaff,
            DateTime lastSyncDate)
        {
            string urlPath;
            string stringDateTime;

            // The pattern gives year-month-day, a space, then 24-hour time to the second; ':' in a
            // custom format is the current culture's time separator. HtmlEncode escapes only
            // HTML-special characters, which this pattern does not produce, so the text normally
            // passes through unchanged.
            stringDateTime = WebUtility.HtmlEncode(lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss"));
            // Segment order must match the route: staff flag, non-staff flag, then the encoded
            // date.
            urlPath = $"NorleTraCentral/CollectLocalDBSRecords/{includeStaff}/{includeNonStaff}/{stringDateTime}";
            var request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return await Helpers.GetResultAsync<List<DBSExtendedRecord>>(request);
        }

        /// <summary>
        /// Every filter defaults to null, so callers can pass only the ones they want, by name.
        /// </summary>
        public static async Task<List<Guid>> CollectLocalDbsIdsAsync(NetworkInfo networkInfo,
            bool? enabled = null,
            bool? syncToAll = null,
            bool? syncToCentral = null,
            bool? createdLocally = null,
            bool? isStaff = null)
        {
            string urlPath;
            // All five filters go into the dictionary even when null; how null entries appear in
            // the query string is decided by QueryBuilder.
            var urlParams = new Dictionary<string, object>
            {
                {"enabled", enabled},
                {"syncToAll", syncToAll},
                {"syncToCentral", syncToCentral},
                {"createdLocally", createdLocally},
                {"isStaff", isStaff},
            };
            // The query text is appended right after the route name, with nothing inserted between
            // them.
            urlPath = "NorleTraCentral/CollectLocalDbsIds" + Helpers.QueryBuilder(urlParams);
            var request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return await Helpers.GetResultAsync<List<Guid>>(request);
        }

        public static async Task<int> DisableLocalRecordsByIds(
            NetworkInfo networkInfo,
            IEnumerable<Guid> recordIds)
        {
            var request = Helpers.CreateWebRequest(
                networkInfo,
                "PUT",
                "NorleTraCentral/DisableLocalRecordsByIds",
                true);
            // The body must be written before the result is read, and the value returned by the
            // write, not the original request, is what GetResultAsync reads from.
            var result = await Helpers.WriteToWebRequestAsync(request, recordIds);
            return await Helpers.GetResultAsync<int>(result);
        }

        public static async Task<List<ScanInfo>> CollectLocalScaninfoAsync(NetworkInfo networkInfo,
            bool? recordEnabled = null,
            bool? recordSyncToCentral = null,
            bool? recordIsStaff = null,
            DateTime? scancodeCreatedFrom = null)
        {
            // The three flags are always added, even when null, while the date below is added only
            // when it has a value, so an unset date leaves its key out entirely.
            var urlParams = new Dictionary<string, object>
            {
                {"recordEnabled", recordEnabled},
                {"recordSyncToCentral", recordSyncToCentral},
                {"recordIsStaff", recordIsStaff},
            };
            if (scancodeCreatedFrom != null)
            {
                // Uses the same format and encoding as CollectLocalDBSRecordsAsync, applied to the
                // underlying DateTime.
                urlParams.Add("scancodeCreatedFrom",
                    WebUtility.HtmlEncode(scancodeCreatedFrom.Value.ToString("yyyy-MM-dd HH:mm:ss")));
            }
            var queryString = Helpers.QueryBuilder(urlParams);
            var request = Helpers.CreateWebRequest(
                networkInfo,
                "GET",
                "NorleTraCentral/CollectLocalScaninfo" + queryString,
                true);
            return await Helpers.GetResultAsync<List<ScanInfo>>(request);
        }

        public static async Task<SatelliteInfo> CollectLocalSatelliteInfoAsync(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/CollectLocalSatelliteInfo", true);
            return await Helpers.GetResultAsync<SatelliteInfo>(request);
        }

        /// <summary>
        /// Blocking twin of CollectLocalSatelliteInfoAsync; it sends the same GET and returns the
        /// value directly through GetResult instead of a task.
        /// </summary>
        public static SatelliteInfo CollectLocalSatelliteInfo(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/CollectLocalSatelliteInfo", true);
            return Helpers.GetResult<SatelliteInfo>(request);
        }

        public static async Task<List<SatelliteInfo>> GetAllSatelliteInfoAsync(NetworkInfo networkInfo)
        {
            // This route's last segment ends in "Async", unlike the other route names, and is sent
            // exactly as written.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetAllSatelliteInfoAsync", true);
            return await Helpers.GetResultAsync<List<SatelliteInfo>>(request);
        }

        public static async Task<int> SyncLocalSatelliteInfoAsync(
            NetworkInfo networkInfo,
            IEnumerable<SatelliteInfo> satellites)
        {
            // The whole satellite collection is written as one PUT body, and the int is read from
            // the response to that write.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncLocalSatelliteInfo", true);
            var result = await Helpers.WriteToWebRequestAsync(request, satellites);
            return await Helpers.GetResultAsync<int>(result);
        }

        public static async Task<bool> CreateLocalSatelliteInfoAsync(NetworkInfo networkInfo, string name)
        {
            var request = Helpers.CreateWebRequest(
                networkInfo,
                "PUT",
                "NorleTraCentral/CreateLocalSatelliteInfo",
                true);
            // The body is only the name string; the bool is read from what the write returned.
            var result = await Helpers.WriteToWebRequestAsync(request, name);
            return await Helpers.GetResultAsync<bool>(result);
        }

        public static async Task<bool> UpdateLocalSatelliteInfoAsync(NetworkInfo networkInfo, SatelliteInfo satellite)
        {
            // This uses POST, while creation above uses PUT, so each call must keep the verb its
            // route is sent with.
            var request = Helpers.CreateWebRequest(
                networkInfo,
                "POST",
                "NorleTraCentral/UpdateLocalSatelliteInfo",
                true);
            var result = await Helpers.WriteToWebRequestAsync(request, satellite);
            return await Helpers.GetResultAsync<bool>(result);
        }

        public static async Task<bool> InsertCentralRejectedRecords(NetworkInfo networkInfo,
            List<CentralRejectedRecord> rejectedRecords)
        {
            var request = Helpers.CreateWebRequest(
                networkInfo,
                "POST",
                "NorleTraCentral/InsertCentralRejectedRecords",
                true);
            // The full list of rejected records is sent as a single POST body.
            var result = await Helpers.WriteToWebRequestAsync(request, rejectedRecords);
            return await Helpers.GetResultAsync<bool>(result);
        }

        public static async Task<List<string>> GetCentralResolvedRecordIds(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetCentralResolvedRecordIds", true);
            return await Helpers.GetResultAsync<List<string>>(request);
        }

        /// <summary>
        /// Sent as a GET with no body, like GetCentralResolvedRecordIds, but to its own route; the
        /// reply is read as a list of strings.
        /// </summary>
        public static async Task<List<string>> RemoveCentralResolvedRecords(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/RemoveCentralResolvedRecords", true);
            return await Helpers.GetResultAsync<List<string>>(request);
        }

        /// <summary>
        /// Returns the list itself rather than a task, because RunWebRequest sends the request and
        /// reads the result in one call.
        /// </summary>
        public static List<CentralRejectedRecord> GetCentralRejectedRecordData(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetCentralRejectedRecordData", true);
            return Helpers.RunWebRequest<List<CentralRejectedRecord>>(request);
        }

        public static async Task<string> ResolveCentralRejectedRecords(NetworkInfo networkInfo, List<string> resolvedCentralIds)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "NorleTraCentral/ResolveCentralRejectedRecords", true);
            // The resolved ids go in the POST body, and the reply is read as a string.
            var result = await Helpers.WriteToWebRequestAsync(request, resolvedCentralIds);
            return await Helpers.GetResultAsync<string>(result);
        }

        public static async Task<string> DisableAndTransferCentralDuplicateRecord(NetworkInfo networkInfo, List<IdCollection> transferIds)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "NorleTraCentral/DisableAndTransferCentralDuplicateRecord", true);
            // The whole list of IdCollection items is sent in one POST body, and the reply is read
            // as a string.
            var result = await Helpers.WriteToWebRequestAsync(request, transferIds);
            return await Helpers.GetResultAsync<string>(result);
        }

        public static async Task<bool> ClearCentralRejectedRecords(NetworkInfo networkInfo)
        {
            // This is a DELETE with no body, and the bool comes straight from the response.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", "NorleTraCentral/ClearCentralRejectedRecords", true);
            return await Helpers.GetResultAsync<bool>(request);
        }

        public static List<NorleTraCentralMessage> GetCentralSatelliteMessages(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetCentralSatelliteMessages", true);
            return Helpers.RunWebRequest<List<NorleTraCentralMessage>>(request);
        }

        /// <summary>
        /// This is a synchronous DELETE with no body, and it returns the bool read by
        /// RunWebRequest.
        /// </summary>
        public static bool DeleteCentralSatelliteMessages(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", "NorleTraCentral/DeleteCentralSatelliteMessages", true);
            return Helpers.RunWebRequest<bool>(request);
        }

        /// <summary>
        /// The body is an anonymous object whose member names are taken from the three variable
        /// names, so renaming a parameter renames the field that is sent.
        /// </summary>
        public static bool InsertCentralSatelliteMessage(NetworkInfo networkInfo, string actionType, object payload, string satelliteId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "NorleTraCentral/InsertCentralSatelliteMessage", true);
            // The synchronous write must finish before RunWebRequest runs the same request object
            // and reads its result.
            Helpers.WriteToWebRequest(request, new { actionType, payload, satelliteId });
            return Helpers.RunWebRequest<bool>(request);
        }

        /// <summary>
        /// Despite the Get name, this returns only a bool read synchronously from a GET with no
        /// arguments.
        /// </summary>
        public static bool GetValidCentralSatellite(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetValidCentralSatellite", true);
            return Helpers.RunWebRequest<bool>(request);
        }
    }
}
