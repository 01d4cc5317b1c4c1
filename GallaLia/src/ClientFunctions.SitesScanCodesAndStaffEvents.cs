/*
 * Wraps calls to a remote HTTP service. Each call builds a request from an endpoint path, sends
 * it, and turns the JSON reply into a typed result. Most methods do every step inline with
 * HttpWebRequest: install the certificate callback, set the verb and four credential headers from
 * networkInfo, attach the proxy, write a JSON body for POST calls, then read and deserialize the
 * whole response. The shorter methods pass the same work through the Helpers builders and readers.
 * Dates go into paths or bodies as fixed-format text, while ids and flags become extra path
 * segments whose order is positional.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net;
using System.IO;
using System.Net.Security;
using System.Security;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SelvoNia.Structures;
using System.Globalization;
using System.Threading.Tasks;
using System.Net.Http;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// Asks getColumns about one table and returns the reply's JSON object as string pairs.
        /// Table is joined to the path as given, so it must already be usable as a single URL
        /// segment.
        /// </summary>
        public static Dictionary<string, string> GetColumns(NetworkInfo networkInfo, string Table)
        {
            // ServerCertificateValidationCallback is a static on ServicePointManager, so this
            // assignment applies to every HTTPS connection in the process, not just this request.
            // It has to be in place before GetResponse opens the connection.
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            // The URL is plain concatenation. baseUrl must end with a slash or the endpoint name
            // fuses with its last segment.
            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "getColumns/" + Table);
            webRequest.Method = "GET";
            // The same four headers, in the same order, are added by every inline method in this
            // class. Changing how credentials are sent means editing each of them or moving them
            // to Helpers.CreateWebRequest.
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            // The proxy comes from the same networkInfo, so proxy settings travel with the
            // connection details rather than with global state.
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // GetResponse sends the request and blocks until headers arrive. For HttpWebRequest a
            // non-success status surfaces as a WebException, so callers see server errors as
            // exceptions rather than as a null result.
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                // The whole body is read into one string before Json.NET parses it. A body of JSON
                // null yields a null dictionary, and any non-object JSON throws.
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Posts GetXMLDataObject as JSON and returns the string the server sends back. The reply
        /// is itself a JSON string value, so DeserializeObject&lt;string&gt; strips the quotes and
        /// unescapes it.
        /// </summary>
        public static string GetXMLData(NetworkInfo networkInfo, GetXMLDataObject GetXMLDataObject)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetXMLData");
            // Marks the body as JSON. It and the other headers must be set before
            // GetRequestStream, after which HttpWebRequest no longer lets them change.
            webRequest.ContentType = "application/json";
            webRequest.Method = "POST";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // Opening the request stream commits the verb and headers. Everything below writes the
            // body and then reads the reply inside this writer's scope.
            using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
            {
                // Send the data.
                string json = JsonConvert.SerializeObject(GetXMLDataObject);
                streamWriter.Write(json);
                streamWriter.Flush();
                // Closing the writer ends the request body before GetResponse is called, so the
                // full JSON has been handed to the request. The Dispose at the end of the using
                // block then has nothing left to do.
                streamWriter.Close();

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

                using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
                {
                    // The response is read while still inside the writer's using block. This is
                    // harmless, because the writer was already closed above.
                    return JsonConvert.DeserializeObject<string>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Same request shape as GetXMLData, aimed at the GetXMLJoin endpoint with a
        /// GetXMLJoinObject body. It also returns the unwrapped JSON string.
        /// </summary>
        public static string GetXMLJoin(NetworkInfo networkInfo, GetXMLJoinObject GetXMLJoinObject)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetXMLJoin");
            webRequest.ContentType = "application/json";
            webRequest.Method = "POST";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
            {
                // Json.NET default settings are used, so the object's public property names become
                // the JSON keys the endpoint receives.
                string json = JsonConvert.SerializeObject(GetXMLJoinObject);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

                using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<string>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Building, sending and parsing all go through Helpers. DBSID is appended to the path
        /// unescaped, unlike the ids in IsEmailInUse.
        /// </summary>
        public static DBSExtendedRecord GetExtendedDBSRecord(NetworkInfo networkInfo, string DBSID)
        {
            return Helpers.RunWebRequest<DBSExtendedRecord>(Helpers.CreateWebRequest(networkInfo, "GET", "GetExtendedDBSRecord/" + DBSID, true));
        }

        /// <summary>
        /// Builds a GET path with four segments: dbsId, the start and end times, and includeImages.
        /// String.Format renders includeImages as True or False.
        /// </summary>
        public static List<DBSEvent> GetDBSEvents(NetworkInfo networkInfo, string dbsId, DateTime StartDate, DateTime EndDate, bool includeImages = false)
        {
            // InvariantCulture fixes the calendar and the colon time separator, and HH gives
            // 24-hour time. HtmlEncode leaves this text unchanged because it holds only digits,
            // dashes, colons and one space. The space is percent-encoded when the Uri is created.
            string StartDateString = WebUtility.HtmlEncode(StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            string EndDateString = WebUtility.HtmlEncode(EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            return Helpers.RunWebRequest<List<DBSEvent>>(Helpers.CreateWebRequest(networkInfo, "GET", String.Format("GetDBSEvents/{0}/{1}/{2}/{3}", dbsId, StartDateString, EndDateString, includeImages), true));
        }

        /// <summary>
        /// Sends the same range in a PUT body instead of the path. The body is a three-item string
        /// list in the order dbsId, start, end, with the dates in the same invariant format but not
        /// HTML-encoded. The inner await completes the write before GetResultAsync is asked for the
        /// reply.
        /// </summary>
        public async static Task<List<DBSEvent>> GetDBSEventsAsync(NetworkInfo networkInfo, string dbsId, DateTime startDate, DateTime endDate)
        {
            return await Helpers.GetResultAsync<List<DBSEvent>>(
                await Helpers.WriteToWebRequestAsync(
                    Helpers.CreateWebRequest(networkInfo, "PUT", "GetDBSEventsModern", true), new List<string>{ dbsId, startDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), endDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) }));
        }

        /// <summary>
        /// Date-only variant of the event query: the time of day is dropped from both bounds. dbsId
        /// is concatenated straight into the path.
        /// </summary>
        public static List<DBSEvent> GetDBSEventsImg(NetworkInfo networkInfo, string dbsId, DateTime StartDate, DateTime EndDate)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            // No culture is passed here, so the current thread culture formats these dates. This
            // differs from GetDBSEvents, which formats with InvariantCulture.
            string StartDateString = WebUtility.HtmlEncode(StartDate.ToString("yyyy-MM-dd"));
            string EndDateString = WebUtility.HtmlEncode(EndDate.ToString("yyyy-MM-dd"));

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetDBSEventsImg/" + dbsId + "/" + StartDateString + "/" + EndDateString);
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<DBSEvent>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Asks whether an email is in use for a given DBSID and returns the server's string map.
        /// Both values go through EscapePathSegment before joining the path, unlike the raw ids
        /// used elsewhere in this class.
        /// </summary>
        public static Dictionary<string, string> IsEmailInUse(NetworkInfo networkInfo, string Email, string DBSID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "IsEmailInUse/" +
                EscapePathSegment(Email) + "/" + EscapePathSegment(DBSID));
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Parameterless GET with no body. The JSON array reply becomes a list of strings, or null
        /// if the body is JSON null.
        /// </summary>
        public static List<string> GetAllUniqueEvacGroups(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetAllUniqueEvacGroups");
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            // The response object itself is not wrapped in a using; only the reader over its
            // stream is disposed when parsing ends.
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Same shape as GetAllUniqueEvacGroups, aimed at a different endpoint: no path arguments,
        /// no body, and a string list back.
        /// </summary>
        public static List<string> GetAllUniqueCustomFields(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetAllUniqueCustomFields");
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Serializes the whole SiteInfo into the POST body and returns the server's string map.
        /// Every public property of SiteInfo is sent, including ones the server may ignore.
        /// </summary>
        public static Dictionary<string, string> AddSite(NetworkInfo networkInfo, SiteInfo site)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "AddSite");
            webRequest.ContentType = "application/json";
            webRequest.Method = "POST";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
            {
                // Send the data.
                string json = JsonConvert.SerializeObject(site);
                // Write, Flush and Close run in that order so all buffered JSON reaches the
                // request stream before the response is requested.
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

                using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Uses the DELETE verb with the site id as the last path segment and no body. The reply is
        /// read as a string map, the same as AddSite.
        /// </summary>
        public static Dictionary<string, string> DeleteSite(NetworkInfo networkInfo, string siteId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            // siteId is appended as given; any slash in it would add a segment to the route.
            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "DeleteSite/" + siteId);
            webRequest.ContentType = "application/json";
            webRequest.Method = "DELETE";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Helpers form of a single-record GET: the site id goes into the path and the reply is
        /// parsed as one SiteInfo.
        /// </summary>
        public static SiteInfo GetSite(NetworkInfo networkInfo, string siteId)
        {
            return Helpers.RunWebRequest<SiteInfo>(Helpers.CreateWebRequest(networkInfo, "GET", "GetSite/" + siteId, true));
        }

        /// <summary>
        /// AuthKey is placed directly in the URL path, so it must be a valid path segment as given.
        /// The reply is parsed as a JSON string.
        /// </summary>
        public static string GetSiteName(NetworkInfo networkInfo, string AuthKey)
        {
            return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "GET", "GetSiteName/" + AuthKey, true));
        }

        /// <summary>
        /// Fetches every site in one GET and parses the JSON array into SiteInfo objects. An empty
        /// array gives an empty list, not null.
        /// </summary>
        public static List<SiteInfo> GetSites(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetSites");
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<SiteInfo>>(streamReader.ReadToEnd());
            }

        }



        /// <summary>
        /// Composes three helpers from the inside out. CreateWebRequest builds a POST, which goes
        /// with scanInfo to WriteToWebRequest, and RunWebRequest then produces the bool result.
        /// </summary>
        public static bool UpdateScanType(NetworkInfo networkInfo, ScanInfo scanInfo)
        {
            return Helpers.RunWebRequest<bool>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "UpdateScanType", true), scanInfo));
        }

        /// <summary>
        /// Single-code counterpart of AddScancodes. It uses POST and RunWebRequest and returns a
        /// string map instead of a bool.
        /// </summary>
        public static Dictionary<string, string> AddScanCode(NetworkInfo networkInfo, ScanInfo ScanInfo)
        {
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddScanCode", true), ScanInfo));
        }

        /// <summary>
        /// Batch form: the whole sequence goes in one PUT call and the result is read through
        /// GetResult rather than RunWebRequest. A lazy IEnumerable is enumerated only when it is
        /// handed to WriteToWebRequest.
        /// </summary>
        public static bool AddScancodes(NetworkInfo networkInfo, IEnumerable<ScanInfo> scaninfo) {
            return Helpers.GetResult<bool>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "PUT", "AddScancodes", true), scaninfo));
        }

        /// <summary>
        /// Async twin of AddScancodes with the same verb and endpoint. The write is awaited first,
        /// so GetResultAsync only starts once that call has returned the request.
        /// </summary>
        public async static Task<bool> AddScancodesAsync(NetworkInfo networkInfo, IEnumerable<ScanInfo> scaninfo)
        {
            return await Helpers.GetResultAsync<bool>(await Helpers.WriteToWebRequestAsync(Helpers.CreateWebRequest(networkInfo, "PUT", "AddScancodes", true), scaninfo));
        }

        /// <summary>
        /// UpdateOnSI becomes a path segment through bool.ToString, giving either
        /// AddScancodeCore/True or AddScancodeCore/False. SI is carried in the POST body.
        /// </summary>
        public static Dictionary<string, string> AddScancodeCore(NetworkInfo networkInfo, ScanInfo SI, bool UpdateOnSI)
        {
            return Helpers.GetResult<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddScancodeCore/" + UpdateOnSI.ToString(), true), SI));
        }

        /// <summary>
        /// Returns the server's JSON object as string keys mapped to integer values for a date
        /// range. Both bounds are day-only text, so any time of day passed in is ignored.
        /// </summary>
        public static Dictionary<string, int> GetDBSReasonFrequencies(NetworkInfo networkInfo, DateTime startDate, DateTime endDate)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            string StartDateString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd"));
            string EndDateString = WebUtility.HtmlEncode(endDate.ToString("yyyy-MM-dd"));

            // The path is endpoint/start/end, with the start and end in yyyy-MM-dd form.
            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl +
                "GetDBSReasonFrequencies/" + StartDateString + "/" + EndDateString);
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, int>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Queries a single day. Only the date part of absenceDate reaches the server, and the
        /// reply is a list of DBSRecord.
        /// </summary>
        public static List<DBSRecord> GetDBSAbsences(NetworkInfo networkInfo, DateTime absenceDate)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            string absenceDateToPass = WebUtility.HtmlEncode(absenceDate.ToString("yyyy-MM-dd"));

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetDBSAbsences/" + absenceDateToPass);
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<DBSRecord>>(streamReader.ReadToEnd());
            }
        }


        /// <summary>
        /// Same request shape as GetDBSAbsences against a different endpoint. The local name
        /// absenceDateToPass is reused here but holds forDate.
        /// </summary>
        public static List<DBSRecord> GetStayedSignedInDBS(NetworkInfo networkInfo, DateTime forDate)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            string absenceDateToPass = WebUtility.HtmlEncode(forDate.ToString("yyyy-MM-dd"));

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetStayedSignedInDBS/" + absenceDateToPass);
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<DBSRecord>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Returns one date from the server. The body must be a JSON date value: a JSON null cannot
        /// be converted to the non-nullable DateTime, and Json.NET throws instead.
        /// </summary>
        public static DateTime FirstVisitorDate(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "FirstVisitorDate");
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<DateTime>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Four path segments follow the endpoint: from day, to day, and withPictures rendered as
        /// True or False. The reply is a list of FullVisitorDetails.
        /// </summary>
        public static List<FullVisitorDetails> GetFullVisitorList(NetworkInfo networkInfo, DateTime fromDate, DateTime toDate, bool withPictures)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            string FromDate = WebUtility.HtmlEncode(fromDate.ToString("yyyy-MM-dd"));
            string ToDate = WebUtility.HtmlEncode(toDate.ToString("yyyy-MM-dd"));

            // Any time of day in fromDate or toDate is dropped by the day-only format above, so
            // the range is sent at day precision.
            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetFullVisitorList/" + FromDate + "/" + ToDate + "/" + withPictures.ToString());
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<FullVisitorDetails>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Posts a VisitorComment as JSON and returns the server's string map. Apart from the
        /// endpoint and body type, it has the same flow as AddSite.
        /// </summary>
        public static Dictionary<string, string> UpdateVisitorComment(NetworkInfo networkInfo, VisitorComment vComment)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "UpdateVisitorComment");
            webRequest.ContentType = "application/json";
            webRequest.Method = "POST";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
            {
                // Send the data.
                string json = JsonConvert.SerializeObject(vComment);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

                using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }




        /// <summary>
        /// Pulls a list of Extended Pupil data back.
        /// </summary>
        /// <param name="networkInfo">NetworkInfo class contains all required connection information</param>
        /// <param name="fromDate">Start date to pull the information</param>
        /// <param name="toDate">End date to pull the information</param>
        /// <param name="pupIld">Pupil ID to be included in the pull</param>
        /// <param name="activityType">Used to filter on a particular activity</param>
        /// <param name="IncludeLowerSchool">Include the lower school in the query</param>
        /// <param name="IncludeSixthForm">Include the Sixth Form in the query</param>
        public static List<ExtendedPupil> GetPupilExtended(NetworkInfo networkInfo, DateTime fromDate, DateTime toDate, string pupIld, string activityType, bool IncludeLowerSchool, bool IncludeSixthForm)
        {
            // Installs the process-wide certificate callback before the request is built, as every
            // inline method here does.
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            // These bounds keep milliseconds with the HH:mm:ss.fff pattern under InvariantCulture,
            // finer than any other date in this class. The dot and colons pass through HtmlEncode
            // unchanged.
            string FromDate = WebUtility.HtmlEncode(fromDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string ToDate = WebUtility.HtmlEncode(toDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            // Six positional segments follow the endpoint: from, to, the escaped pupIld, the
            // escaped activityType, then IncludeLowerSchool and IncludeSixthForm as True or False.
            // Reordering them changes which value the server reads in each slot.
            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetPupilExtended/" +
                FromDate + "/" + ToDate + "/" + EscapePathSegment(pupIld) + "/" + EscapePathSegment(activityType) + "/" + IncludeLowerSchool.ToString() + "/" + IncludeSixthForm.ToString());
            webRequest.Method = "GET";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            // The parsed list of ExtendedPupil is returned straight from the reader's scope.
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();
            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<ExtendedPupil>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Posts an MISRule as JSON and returns the server's string map. It is the create half of
        /// the AddMISRule and DeleteMISRule pair.
        /// </summary>
        public static Dictionary<string, string> AddMISRule(NetworkInfo networkInfo, MISRule rule)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "AddMISRule");
            webRequest.ContentType = "application/json";
            webRequest.Method = "POST";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
            {
                // Send the data.
                string json = JsonConvert.SerializeObject(rule);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

                using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// DELETE with the rule id as the final path segment and no body written. ruleId is not
        /// escaped before concatenation.
        /// </summary>
        public static Dictionary<string, string> DeleteMISRule(NetworkInfo networkInfo, string ruleId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest webRequest = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "DeleteMISRule/" + ruleId);
            webRequest.ContentType = "application/json";
            webRequest.Method = "DELETE";
            webRequest.Headers.Add("Username", networkInfo.userName);
            webRequest.Headers.Add("Password", networkInfo.userPassword);
            webRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            webRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            webRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();

            using (StreamReader streamReader = new StreamReader(webResponse.GetResponseStream()))
            {
                // The reply to a delete is parsed as string pairs, the same as AddMISRule, so
                // callers can handle both outcomes the same way.
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }
    }

}
