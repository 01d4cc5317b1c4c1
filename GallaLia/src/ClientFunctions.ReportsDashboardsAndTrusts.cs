/*
 * Client calls for MIS rules, settings, reports, widgets, system rules, dashboard layouts, table
 * update times, groups, trusts and quick scans. Each one sends a single request to
 * networkInfo.baseUrl plus an endpoint name and returns the JSON reply parsed with Json.NET. Most
 * methods build an HttpWebRequest inline: they set the process-wide certificate callback, the four
 * credential headers and the proxy. Add and update calls then write a serialized object as the
 * body; gets and deletes go straight to GetResponse. SetSetting and GetTableUpdates instead
 * compose the Helpers request methods, called unqualified through the using static directive.
 */
using SelvoNia.Structures;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using static GallaLia.Helpers;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// Reads the rules as a JSON array. The response is held as a plain WebResponse because
        /// only its body stream is used.
        /// </summary>
        public static List<MISRule> GetMISRules(NetworkInfo networkInfo)
        {
            // The callback lives on ServicePointManager and so applies to the whole process.
            // Setting it before WebRequest.Create makes sure this call's connection is checked by
            // it.
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetMISRules");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            // ConfigureProxy is reached through the using static directive. The proxy is assigned
            // before GetResponse opens the connection, because setting it after the request starts
            // throws.
            request.Proxy = ConfigureProxy(networkInfo);

            // GetResponse sends the GET and waits synchronously. A non-success status throws
            // WebException, so the lines after it only run on a successful reply.
            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                // An empty JSON array yields an empty list. A body that is the literal null yields
                // null, which is returned as is.
                var results = JsonConvert.DeserializeObject<List<MISRule>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Packs the name and value into a SetSetting object and posts it. Neither value is checked
        /// here, so null or empty strings reach the payload unchanged.
        /// </summary>
        public static Dictionary<string, string> SetSetting(NetworkInfo networkInfo, string settingName, string settingValue)
        {
            SetSetting settings = new SetSetting();
            settings.settingName = settingName;
            settings.settingValue = settingValue;

            // Reads inside out. CreateWebRequest builds the POST to SetSetting, WriteToWebRequest
            // attaches the settings object as the body, and RunWebRequest sends it and parses the
            // reply as a string map.
            return RunWebRequest<Dictionary<string, string>>(WriteToWebRequest(CreateWebRequest(networkInfo, "POST", "SetSetting", true), settings));
        }

        /// <summary>
        /// Posts the report as a JSON object and returns the reply as a string map. An HTTP error
        /// status surfaces from GetResponse as a WebException.
        /// </summary>
        public static Dictionary<string, string> AddReport(NetworkInfo networkInfo, NorleTraReport rpt)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddReport");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(rpt);
                streamWriter.Write(json);
                streamWriter.Flush();
                // Closing the writer closes the request stream and ends the body. This has to
                // happen before GetResponse, which then sends the finished request.
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    // The reply is parsed as a flat JSON object. A literal null reply becomes a
                    // null map, which callers receive as is.
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// No request stream is opened here, unlike the pupil deletions in this class, so the
        /// DELETE goes without a body; the ContentType header is still set.
        /// </summary>
        public static Dictionary<string, string> DeleteReport(NetworkInfo networkInfo, string ReportID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            // ReportID is appended without escaping, so characters such as '/' or '?' would change
            // the path or start a query string.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteReport/" + ReportID);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// No paging or filter argument is sent. The whole array the endpoint returns is read into
        /// memory and deserialized at once.
        /// </summary>
        public static List<NorleTraReport> GetAllReports(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetAllReports");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<NorleTraReport>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Same body-then-response order as AddReport, with a Widget as the body. The parameter
        /// shares its type's name, and inside the method that name refers to the argument.
        /// </summary>
        public static Dictionary<string, string> AddWidget(NetworkInfo networkInfo, Widget Widget)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddWidget");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Widget);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// The widget id is a string here while WidgetInUse takes an int. For a numeric id both
        /// produce the same decimal text in the path.
        /// </summary>
        public static Dictionary<string, string> DeleteWidget(NetworkInfo networkInfo, string WidgetID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteWidget/" + WidgetID);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Reads the full widget list in one response and returns it unfiltered; each call makes a
        /// new request, with no local caching.
        /// </summary>
        public static List<Widget> GetAllWidgets(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetAllWidgets");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<Widget>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// The rule arrives in a parameter named Layout, and that argument is what gets serialized
        /// as the body.
        /// </summary>
        public static Dictionary<string, string> AddSystemRule(NetworkInfo networkInfo, SystemRule Layout)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddSystemRule");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                // The SystemRule is written as one JSON object. The writer is closed right after,
                // so the body is complete before the response is requested.
                string json = JsonConvert.SerializeObject(Layout);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// Plain list read with no arguments; an empty JSON array gives an empty list.
        /// </summary>
        public static List<SystemRule> GetSystemRules(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetSystemRules");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<SystemRule>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// DELETE by id with no body, handled like DeleteReport apart from the endpoint name. ID is
        /// appended to the path unescaped.
        /// </summary>
        public static Dictionary<string, string> DeleteSystemRule(NetworkInfo networkInfo, string ID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteSystemRule/" + ID);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Posts one layout as JSON; GetDashboardLayouts and GetDashboardLayoutByUserID read
        /// layouts back through their own endpoints.
        /// </summary>
        public static Dictionary<string, string> AddDashboardLayout(NetworkInfo networkInfo, DashboardLayout Layout)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddDashboardLayout");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Layout);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// Returns the list the endpoint sends, parsed from a JSON array of layout objects.
        /// </summary>
        public static List<DashboardLayout> GetDashboardLayouts(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetDashboardLayouts");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<DashboardLayout>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// LayID goes into the path unchanged. The reply map is parsed the same way as in the other
        /// delete calls.
        /// </summary>
        public static Dictionary<string, string> DeleteDashboardLayout(NetworkInfo networkInfo, string LayID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteDashboardLayout/" + LayID);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Unlike the list reads, this one expects a single JSON object. A literal null reply gives
        /// a null layout, so callers must be ready for null.
        /// </summary>
        public static DashboardLayout GetDashboardLayoutByUserID(NetworkInfo networkInfo, string UserId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            // UserId is appended to the path unescaped, so it must not contain '/' or '?' if it is
            // to stay a single path segment.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetDashboardLayoutByUserID/" + UserId);
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var jsonResponse = JsonConvert.DeserializeObject<DashboardLayout>(resultString);
                return jsonResponse;
            }
        }

        public static Dictionary<string, DateTime> GetTableUpdates(NetworkInfo networkInfo)
        {
            // The reply is requested as a map from string keys to DateTime values. The helpers do
            // the sending and parsing, as in SetSetting.
            return RunWebRequest<Dictionary<string, DateTime>>(CreateWebRequest(networkInfo, "GET", "GetTableUpdates", true));
        }

        /// <summary>
        /// The int id is concatenated into the path, so a WidgetID of 7 requests WidgetInUse/7.
        /// </summary>
        public static bool WidgetInUse(NetworkInfo networkInfo, int WidgetID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "WidgetInUse/" + WidgetID);
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                // The reply must be a bare JSON true or false; whether the widget counts as in use
                // is decided by the endpoint.
                var results = JsonConvert.DeserializeObject<bool>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Reads the group list with no arguments and returns it parsed from a JSON array of
        /// GroupDetails objects.
        /// </summary>
        public static List<GroupDetails> GetGroups(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetGroups");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<GroupDetails>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Same body-then-response order as the other add calls, with the Trust object as the JSON
        /// body. Inside the method the name Trust refers to the parameter.
        /// </summary>
        public static Dictionary<string, string> AddTrust(NetworkInfo networkInfo, Trust Trust)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddTrust");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Trust);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// TrustId is appended to the path as given. The DELETE carries no body, and its reply is
        /// parsed into a string map.
        /// </summary>
        public static Dictionary<string, string> DeleteTrust(NetworkInfo networkInfo, string TrustId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteTrust/" + TrustId);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Returns every trust the endpoint sends as a list; nothing is filtered or cached on this
        /// side.
        /// </summary>
        public static List<Trust> GetTrusts(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetTrusts");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<Trust>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Uses POST with the QuickScan object as the body. The endpoint name, not the HTTP verb,
        /// marks it as an update.
        /// </summary>
        public static Dictionary<string, string> UpdateQS(NetworkInfo networkInfo, QuickScan QS)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UpdateQS");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(QS);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                var httpResponse = (HttpWebResponse)request.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    var resultString = streamReader.ReadToEnd();
                    var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                    return results;
                }
            }
        }

        /// <summary>
        /// The quick scan is addressed by the string in MacAddress, appended to the path unchanged.
        /// Characters in it that are special in URLs are not escaped.
        /// </summary>
        public static Dictionary<string, string> DeleteQuickScan(NetworkInfo networkInfo, string MacAddress)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteQuickScan/" + MacAddress);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<Dictionary<string, string>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Reads all quick scans as a list; these are the same QuickScan type that UpdateQS posts.
        /// </summary>
        public static List<QuickScan> GetQuickScans(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetQuickScans");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                var results = JsonConvert.DeserializeObject<List<QuickScan>>(resultString);
                return results;
            }
        }

        /// <summary>
        /// Parses the reply as a list of ScanInfo items, a different type from the QuickScan
        /// records returned by GetQuickScans.
        /// </summary>
        public static List<ScanInfo> GetTrustScanCodes(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetTrustScanCodes");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = ConfigureProxy(networkInfo);

            WebResponse response = request.GetResponse();
            Stream dataStream = response.GetResponseStream();
            using (StreamReader reader = new StreamReader(dataStream))
            {
                string resultString = reader.ReadToEnd();

                // An empty JSON array gives an empty list, while a literal null reply gives null.
                var results = JsonConvert.DeserializeObject<List<ScanInfo>>(resultString);
                return results;
            }
        }
    }
}
