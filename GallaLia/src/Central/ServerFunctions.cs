/*
 * Wraps the NorleTraCentral HTTP routes for a satellite, one static method per route, with no
 * state shared between calls beyond the constant certificate flag. Each method builds a relative
 * URL, has Helpers create a request with an HTTP verb, and optionally writes a body object to it.
 * The same request object then goes to Helpers.GetResult or GetResultAsync, which reads the reply
 * as the method's return type. Three routes also have blocking versions beside their async ones:
 * SyncDBSEvents, CollectDBSEvents and SyncDBSRecords.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using SelvoNia.Structures;
using Newtonsoft.Json;

namespace GallaLia.Central
{
    /// <summary>
    /// Stateless wrapper over the NorleTraCentral routes; each method builds one request, writes the
    /// body if any, and deserializes the reply into the declared return type.
    /// </summary>
    public sealed class ServerFunctions
    {
        /// <summary>
        /// Compile-time constant passed as the last argument to every request factory call below,
        /// so every request is built with false; changing it here changes all routes at once.
        /// </summary>
        const bool _acceptAllCerts = false;

        /// <summary>
        /// The only method that uses CreateWebRequestNoAuth; every other route goes through
        /// CreateWebRequest.
        /// </summary>
        public static async Task<bool> StatusAsync(NetworkInfo networkInfo)
        {
            return await Helpers.GetResultAsync<bool>(Helpers.CreateWebRequestNoAuth(networkInfo, "GET", "NorleTraCentral/Status", _acceptAllCerts));
        }

        public static async Task<DateTime> LicenceExpirationAsync(NetworkInfo networkInfo)
        {
            return await Helpers.GetResultAsync<DateTime>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/LicenceExpiration", _acceptAllCerts));
        }

        /// <summary>
        /// Blocking twin of SyncDBSEventsAsync on the same PUT route: the events are written into
        /// the request before GetResult reads the reply, so the body has to be complete before the
        /// result is requested.
        /// </summary>
        public static bool SyncDBSEvents(NetworkInfo networkInfo, IEnumerable<DBSEvent> events)
        {
            return Helpers.GetResult<bool>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncDBSEvents", _acceptAllCerts), events));
        }

        /// <summary>
        /// The inner await makes sure the body write has finished before GetResultAsync receives
        /// the request, keeping the same write-then-read order as the blocking version.
        /// </summary>
        public static async Task<bool> SyncDBSEventsAsync(NetworkInfo networkInfo, IEnumerable<DBSEvent> events)
        {
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncDBSEvents", _acceptAllCerts), events));
        }

        public static List<DBSEvent> CollectDBSEvents(NetworkInfo networkInfo, DateTime lastSyncDate, Guid satelliteToExclude)
        {
            // The date goes into the URL path as a four-digit year, month and day, then a space
            // and a 24-hour time to whole seconds, with no offset. ToString does not convert the
            // time zone, so the value is sent in whatever kind the caller passed.
            var date = WebUtility.HtmlEncode(lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss"));
            // Path order is date first, then the satellite Guid in its default hyphenated
            // 36-character form.
            string completeUrl = string.Format("NorleTraCentral/CollectDBSEvents/{0}/{1}", date, satelliteToExclude.ToString());
            return Helpers.GetResult<List<DBSEvent>>(Helpers.CreateWebRequest(networkInfo, "GET", completeUrl, _acceptAllCerts));
        }

        public static async Task<List<DBSEvent>> CollectDBSEventsAsync(NetworkInfo networkInfo, DateTime lastSyncDate, Guid satelliteToExclude)
        {
            // Same encoding and path as the blocking CollectDBSEvents, so the two must be changed
            // together if the route changes.
            var date = WebUtility.HtmlEncode(lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss"));
            string completeUrl = string.Format("NorleTraCentral/CollectDBSEvents/{0}/{1}", date, satelliteToExclude.ToString());
            return await Helpers.GetResultAsync<List<DBSEvent>>(Helpers.CreateWebRequest(networkInfo, "GET", completeUrl, _acceptAllCerts));
        }

        public static async Task<IEnumerable<DBSEvent>> CollectSignInEventsAsync(NetworkInfo networkInfo, Guid satelliteId, IEnumerable<KeyValuePair<string, DateTime>> dbsIdActivityDate)
        {
            // Unlike the other collect routes, this one sends its query data as a PUT body: pairs
            // of a string id and an activity date, serialized by WriteToWebRequestAsync.
            var url = string.Format("NorleTraCentral/CollectSignInEvents/{0}", satelliteId.ToString());
            return await Helpers.GetResultAsync<IEnumerable<DBSEvent>>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", url, _acceptAllCerts), dbsIdActivityDate));
        }

        public static bool SyncDBSRecords(NetworkInfo networkInfo, IEnumerable<DBSExtendedRecord> ExtendedRecords)
        {
            return Helpers.GetResult<bool>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncDBSRecords", _acceptAllCerts), ExtendedRecords));           
        }

        public static async Task<bool> SyncDBSRecordsAsync(NetworkInfo networkInfo, IEnumerable<DBSExtendedRecord> ExtendedRecords)
        {
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncDBSRecords", _acceptAllCerts), ExtendedRecords));
        }

        public static async Task<List<DBSExtendedRecord>> CollectDBSRecordsAsync(NetworkInfo networkInfo, DateTime lastSyncDate, Guid satelliteToExclude)
        {
            var date = WebUtility.HtmlEncode(lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss"));
            // Same segment order as CollectDBSEvents, date then excluded satellite; it has no
            // blocking twin.
            var completeUrl = string.Format("NorleTraCentral/CollectDBSRecords/{0}/{1}", date, satelliteToExclude.ToString());            
            return await Helpers.GetResultAsync<List<DBSExtendedRecord>>(Helpers.CreateWebRequest(networkInfo, "GET", completeUrl, _acceptAllCerts));
        }

        public static async Task<List<DBSRecord>> GetCentralReducedDBSRecords(NetworkInfo networkInfo)
        {
            // Takes no parameters: the reply is the full reduced list with no date or satellite
            // filter in the URL.
            var url = "NorleTraCentral/GetCentralReducedDBSRecords";
            return await Helpers.GetResultAsync<List<DBSRecord>>(Helpers.CreateWebRequest(networkInfo, "GET", url, _acceptAllCerts));
        }

        public static async Task<List<DBSExtendedRecord>> CollectDbsRecordsForIdsAsync(NetworkInfo networkInfo, Guid satelliteIdToExclude, DateTime lastSyncDate, IEnumerable<Guid> recordIds)
        {
            // Segment order is reversed from CollectDBSRecords: the satellite Guid comes first and
            // the encoded date second, so reusing either format string for the other route would
            // swap the values.
            var completeUrl = string.Format("NorleTraCentral/CollectDbsRecordsForIds/{0}/{1}", satelliteIdToExclude, WebUtility.HtmlEncode(lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss")));
            // POST carries the requested record ids in the body, which keeps a long id list out of
            // the URL.
            return await Helpers.GetResultAsync<List<DBSExtendedRecord>>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "POST", completeUrl, _acceptAllCerts), recordIds));
        }

        public static async Task<List<Guid>> CollectDBSRecordIdsAsync(NetworkInfo networkInfo, Guid satelliteId)
        {
            string completeUrl = string.Format("NorleTraCentral/CollectDBSRecordIDs/{0}", satelliteId.ToString());
            return await Helpers.GetResultAsync<List<Guid>>(Helpers.CreateWebRequest(networkInfo, "GET", completeUrl, _acceptAllCerts));
        }

        public static async Task<int> SyncDisabledRecordIdsAsync(NetworkInfo networkInfo, Guid satelliteId, IEnumerable<Guid> dbsIds)
        {           
            // Built by string concatenation rather than Format, giving the same path shape; the
            // reply is read as an int instead of the bool used by the other sync routes.
            return await Helpers.GetResultAsync<int>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncDisabledRecordIDs/" + satelliteId.ToString(), _acceptAllCerts), dbsIds));
        }

        public static async Task<List<Guid>> CollectRecordsToDisableLocallyAsync(NetworkInfo networkInfo, Guid satelliteId, IEnumerable<Guid> dbsIds)
        {
            // The Guid is passed to Format directly, which calls its default ToString and produces
            // the same text as the explicit ToString calls elsewhere.
            string completeUrl = string.Format("NorleTraCentral/CollectRecordsToDisableLocally/{0}", satelliteId);
            return await Helpers.GetResultAsync<List<Guid>>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "POST", completeUrl, _acceptAllCerts), dbsIds));
        }

        public static async Task<bool> SyncScancodesAsync(NetworkInfo networkInfo, IEnumerable<ScanInfo> scancards)
        {
            // The route segment is SyncScaninfo while the method and parameter say scancodes and
            // scancards; the URL text is what the server matches.
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncScaninfo", _acceptAllCerts), scancards));
        }

        public static async Task<List<ScanInfo>> CollectAllScaninfoAsync(NetworkInfo networkInfo)
        {
            return await Helpers.GetResultAsync<List<ScanInfo>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/CollectAllScaninfo", _acceptAllCerts));
        }

        public static async Task<bool> DeleteScaninfoAsync(NetworkInfo networkInfo, Guid satelliteId, IEnumerable<string> scaninfoIds)
        {
            string completeUrl = string.Format("NorleTraCentral/DeleteScaninfo/{0}", satelliteId.ToString());
            // DELETE is sent with a body here, the list of string ids, while the satellite id goes
            // in the path.
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "DELETE", completeUrl, _acceptAllCerts), scaninfoIds));
        }

        public static async Task<bool> SyncSatelliteInfoAsync(NetworkInfo networkInfo, SatelliteInfo satelliteInfo)
        {
            // Sends a single SatelliteInfo object as the body rather than a collection.
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/SyncSatelliteInfo", _acceptAllCerts), satelliteInfo));
        }

        public static async Task<List<SatelliteInfo>> CollectSatelliteInfoAsync(NetworkInfo networkInfo)
        {
            return await Helpers.GetResultAsync<List<SatelliteInfo>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/CollectSatelliteInfo", _acceptAllCerts));
        }

        public static async Task<bool> GetAllowCentralDuplications(NetworkInfo networkInfo)
        {
            // Reads one bool setting from the server on each call; nothing is cached here, so
            // callers pay a request every time.
            return await Helpers.GetResultAsync<bool>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraCentral/GetAllowCentralDuplications", _acceptAllCerts));
        }

        public static async Task<bool> CreateMessage(NetworkInfo networkInfo, IEnumerable<NorleTraCentralMessage> centralMessages)
        {
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraCentral/CreateMessage", _acceptAllCerts), centralMessages));
        }

        public static async Task<List<NorleTraCentralMessage>> GetCentralMessages(NetworkInfo networkInfo)
        {
            // Format with no arguments and no braces returns the text unchanged, so this is the
            // plain route.
            var url = string.Format("NorleTraCentral/GetCentralMessages");
            return await Helpers.GetResultAsync<List<NorleTraCentralMessage>>(Helpers.CreateWebRequest(networkInfo, "GET", url, _acceptAllCerts));
        }

        public static async Task<bool> MarkMessageProcessed(NetworkInfo networkInfo, IEnumerable<Guid> centralMessages)
        {
            // PATCH with the message Guids as the body; the route names the messages to mark as
            // processed after GetCentralMessages has returned them.
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PATCH", "NorleTraCentral/MarkMessageProcessed", _acceptAllCerts), centralMessages));
        }

    }
}
