/*
 * Static client calls that each send one HTTP request to the datastore service and turn its JSON
 * reply into a typed result, covering absence types, holiday allowances, DBS events, door access
 * departments, MIS and system endpoints. Most methods pass the HTTP method, path and a flag to
 * Helpers.CreateWebRequest. When there is a body, they pass the request and the body object
 * through Helpers.WriteToWebRequest. They then run the request with a Helpers runner typed to the
 * expected result. A few methods build the HttpWebRequest by hand: they append the path to
 * baseUrl, add the credential headers themselves and deserialize the reply with Json.NET. Every
 * call takes its address and credentials from the NetworkInfo passed in.
 */
using SelvoNia.DoorAccessControl;
using SelvoNia.Structures;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// Builds the request by hand rather than through Helpers.CreateWebRequest. The URL is
        /// plain string concatenation, so baseUrl must already end with the separator that goes
        /// before the endpoint name. The four credential headers and the proxy are set here.
        /// </summary>
        public static List<AbsenceType> ListAbsenceType(NetworkInfo networkInfo)
        {
            // generate request
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "ListAbsenceType");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            // GetResponse throws a WebException for a failed status and nothing here catches it,
            // so callers get that raw exception. Disposing the reader also closes the response
            // stream.
            using (StreamReader streamReader = new StreamReader(((HttpWebResponse)request.GetResponse()).GetResponseStream()))
            {
                string result = streamReader.ReadToEnd();
                // A JSON body of null deserializes to a null list, not an empty one.
                return JsonConvert.DeserializeObject<List<AbsenceType>>(result);
            }
        }

        public static Dictionary<string, string> AddHolidayAllowance(NetworkInfo networkInfo, HolidayAllowance Allow)
        {
            // The allowance object goes to WriteToWebRequest as the body, and the request it
            // returns is the one that runs. The reply is read as string pairs.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddHolidayAllowance", true), Allow));
        }

        public static Dictionary<string, string> DeleteHolidayAllowance(NetworkInfo networkInfo, string Id)
        {
            // The id is the last path segment and the DELETE has no body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteHolidayAllowance/{Id}", true));
        }

        public static List<HolidayAllowance> ListHolidayAllowance(NetworkInfo networkInfo, string DBSID)
        {
            return Helpers.RunWebRequest<List<HolidayAllowance>>(Helpers.CreateWebRequest(networkInfo, "GET", $"ListHolidayAllowance/{DBSID}", true));
        }

        public static List<DBSEvent> GetAllDbsEvents(NetworkInfo networkInfo, DateTime startDate, DateTime endDate, bool includeStaff, bool includeNonStaff, bool includeImage, bool central)
        {
            // Both dates use a format that includes milliseconds, while GetDbsEvents drops them.
            // The encoded strings become path segments.
            string startString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            string endString = WebUtility.HtmlEncode(endDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            // The four flags are interpolated with bool.ToString, so they appear as True or False.
            // For example, staff only with central gives a path ending in /True/False/False/True.
            string urlPath = $"GetAllDbsEvents/{startString}/{endString}/{includeStaff}/{includeNonStaff}/{includeImage}/{central}";
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return Helpers.GetResult<List<DBSEvent>>(request);
        }

        /// <summary>
        /// Builds exactly the same path as GetAllDbsEvents and differs only in awaiting
        /// GetResultAsync, so a change to the path or the date format has to be made in both.
        /// </summary>
        public static async Task<List<DBSEvent>> GetAllDbsEventsAsync(NetworkInfo networkInfo, DateTime startDate, DateTime endDate, bool includeStaff, bool includeNonStaff, bool includeImage, bool central)
        {
            string startString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            string endString = WebUtility.HtmlEncode(endDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            string urlPath = $"GetAllDbsEvents/{startString}/{endString}/{includeStaff}/{includeNonStaff}/{includeImage}/{central}";
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return await Helpers.GetResultAsync<List<DBSEvent>>(request);
        }

        /// <summary>
        /// This method is async although its name has no Async suffix. It uses a seconds-only date
        /// format, puts dbsId before the dates, and runs through RunWebRequestAsync rather than
        /// GetResultAsync.
        /// </summary>
        public static async Task<List<DBSEvent>> GetDbsEvents(NetworkInfo networkInfo, DateTime startDate, DateTime endDate, string dbsId)
        {
            string startString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd HH:mm:ss"));
            string endString = WebUtility.HtmlEncode(endDate.ToString("yyyy-MM-dd HH:mm:ss"));
            string urlPath = $"GetDBSEvents/{dbsId}/{startString}/{endString}";
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true);
            return await Helpers.RunWebRequestAsync<List<DBSEvent>>(request);
        }

        //MIS

        public static string GetSimsConnectorVersionNumber(NetworkInfo networkInfo)
        {
            // The endpoint sits under the MIS/ prefix, and the reply is read as a plain string.
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", $"MIS/GetSimsConnectorVersionNumber", true);
            return Helpers.RunWebRequest<string>(request);
        }

        public static bool UpdateVisitorFeedbackDetails(NetworkInfo networkInfo, BasicVisitorDetails visitor)
        {
            // The visitor object is the PUT body, and the reply is read as a bool through
            // GetResult rather than RunWebRequest.
            HttpWebRequest request = Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "PUT", $"Visitors/UpdateVisitorFeedbackDetails", true), visitor);
            return Helpers.GetResult<bool>(request);
        }

        // DoorAccess
        public static List<DoorAccessDepartment> GetDoorAccessDepartments(NetworkInfo networkInfo)
        {
            // generate request
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "GetDoorAccessDepartments");
            request.Method = "GET";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(((HttpWebResponse)request.GetResponse()).GetResponseStream()))
            {
                string result = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<DoorAccessDepartment>>(result);
            }
        }

        /// <summary>
        /// Another hand-built request. The department value is appended unescaped as the last path
        /// segment, and no body is written although a JSON content type is set.
        /// </summary>
        public static Dictionary<string, string> DeleteDoorAccessDepartments(NetworkInfo networkInfo, string norletradepartment)
        {
            // generate request
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "DeleteDoorAccessDepartments/" + norletradepartment);
            request.ContentType = "application/json";
            request.Method = "DELETE";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(((HttpWebResponse)request.GetResponse()).GetResponseStream()))
            {
                string result = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
            }
        }

        public static Dictionary<string, string> AddDoorAccessDepartments(NetworkInfo networkInfo, DoorAccessDepartment departmentLink)
        {
            // generate request
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(networkInfo.baseUrl + "AddDoorAccessDepartments");
            // The content type is needed here because the department link is sent as a JSON body.
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            // The body must be written and the request stream closed before GetResponse is called,
            // because HttpWebRequest sends the request only once its body is complete. The outer
            // using later disposes a writer that is already closed, which has no further effect.
            using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(departmentLink);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(((HttpWebResponse)request.GetResponse()).GetResponseStream()))
                {
                    string result = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
                }
            }
        }

        public static string SystemRefreshBackupCompleted(NetworkInfo networkInfo, string refreshId)
        {
            // A POST with no body, so the refresh id in the path is the only input.
            return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "POST", $"SystemRefreshBackupCompleted/{refreshId}", true));
        }

        public static string GetColLength(NetworkInfo networkInfo, string tblName, string colName)
        {
            // Table and column names travel as two separate path segments, and the length comes
            // back as a string.
            return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "GET", $"GetColLength/{tblName}/{colName}", true));
        }

        public static async Task<bool> UpdateEvacAssistForDBSRecord(NetworkInfo networkInfo, string DBSID, bool EvacAssistance)
        {
            // The flag goes into the path as True or False, and the PUT carries no body.
            return await Helpers.GetResultAsync<bool>(Helpers.CreateWebRequest(networkInfo, "PUT", $"UpdateEvacAssistForDBSRecord/{DBSID}/{EvacAssistance}", true));
        }

        public static bool ExportBitmapToFilePath(NetworkInfo networkInfo, BitmapExport bitmapToExport)
        {
            // The bitmap description is serialized as the POST body, and the service's bool reply
            // is returned as is.
            return Helpers.RunWebRequest<bool>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", $"ExportBitmapToFilePath", true), bitmapToExport));
        }

        public static void DeleteFileAtPath(NetworkInfo networkInfo, Uri filepath)
        {
            // The Uri object itself is written as the body of a DELETE, and any reply is not
            // passed back to the caller.
            Helpers.RunWebRequest(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteFileAtPath", true), filepath));
        }

        public static bool CheckIfScancodeExistsByScanId(NetworkInfo networkInfo, string ScanId)
        {
            // The scan id is appended unescaped, and the reply is read directly as a bool.
            return Helpers.RunWebRequest<bool>(Helpers.CreateWebRequest(networkInfo, "GET", "CheckIfScancodeExistsByScanId/" + ScanId, true));
        }

        public static string SearchCompaniesHouse(NetworkInfo networkInfo, string companyName)
        {
            // The company name goes into the path escaped, so a '/', '?' or '#' in it stays part of
            // the one segment.
            return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "POST", "SearchCompaniesHouse/" + EscapePathSegment(companyName), true));
        }

        public static DateTime GetDatastoreLastStartUp(NetworkInfo networkInfo)
        {
            // The reply is deserialized straight into a DateTime through the generic runner.
            return Helpers.RunWebRequest<DateTime>(Helpers.CreateWebRequest(networkInfo, "GET", "GetDatastoreLastStartUp", true));
        }

        public static Dictionary<string, string> ReturnAppFileList(NetworkInfo networkInfo, string applicationRequested)
        {
            // The application name is appended unescaped, unlike the escaped company name above.
            // The reply is read as string pairs.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "ReturnAppFileList/" + applicationRequested, true));
        }
        //ReturnApplicationFiles
        public static Dictionary<string, string> ReturnApplicationFiles(NetworkInfo networkInfo, string applicationRequested)
        {
            // Same shape as ReturnAppFileList, only the endpoint name differs.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "ReturnApplicationFiles/" + applicationRequested, true));
        }
    }
}
