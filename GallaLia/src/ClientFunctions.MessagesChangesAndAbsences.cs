using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using SelvoNia.Structures;
using Newtonsoft.Json;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// Requests latest HUD messages from server
        /// </summary>
        /// <param name="networkInfo">
        /// Network Information Structure
        /// </param>
        /// <returns></returns>
        public static List<HUDMessage> GetRecentHUDMessages(NetworkInfo networkInfo)
        {
            // Every call sends the user name, password, partner id and security token as plain
            // headers on each request; baseUrl is expected to end with "/" because the route name
            // is appended directly.
            var httpWebRequest = (HttpWebRequest) WebRequest.Create(networkInfo.baseUrl + "GetRecentHUDMessages");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            // The proxy is set before GetResponse, since changing it after the request has been
            // sent has no effect.
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // GetResponse throws WebException on a non-success status or network failure, so
            // callers see an exception rather than a null list; a body of "null" deserializes to
            // null.
            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var list = JsonConvert.DeserializeObject<List<HUDMessage>>(result);
                return list;
            }
        }

        /// <summary>
        /// Sets a user setting on the server
        /// </summary>
        /// <param name="networkInfo">Network Information Structure</param>
        /// <param name="userSetting">
        /// SelvoNia.Structures.UserSettings structure with setting to change on the server
        /// </param>
        /// <returns>A string dictionary containing "success" boolean containing success state of the operation</returns>
        public static Dictionary<string, string> SetUserSetting(NetworkInfo networkInfo, UserSettings userSetting)
        {
            var httpWebRequest = (HttpWebRequest) WebRequest.Create(networkInfo.baseUrl + "SetUserSetting");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);


            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // The body has to be written and the request stream closed before GetResponse is
            // called, or the server reads an incomplete body.
            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(userSetting);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                // The response is read while the writer is still inside its using block; closing
                // it above is what ends the JSON body first.
                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string responseText = streamReader.ReadToEnd();
                    // The server replies with a flat string map; per the summary a "success" entry
                    // holds the outcome as text, so callers compare strings, not a bool.
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);
                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Gets user settings from the server
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="userID">The user ID to get settings for (ID of your client instance)</param>
        /// <returns>List of UserSettings class</returns>
        public static List<UserSettings> GetUserSettings(NetworkInfo networkInfo, Guid userID)
        {
            // The Guid is appended using its default "D" format, e.g.
            // "GetUserSettings/0f8fa4b2-...", with no extra encoding.
            var httpWebRequest =
                (HttpWebRequest) WebRequest.Create(networkInfo.baseUrl + "GetUserSettings/" + userID);
          
            // A content type on a GET has no body to describe; it is sent only as a header.
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string responseText = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<UserSettings>>(responseText);

                return responseObject;
            }
        }

        /// <summary>
        /// Adds an InView message
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Msg">An instance of SelvoNia.Structures.InViewMessage class </param>
        /// <returns></returns>
        public static Dictionary<string, string> AddInViewMessage(NetworkInfo networkInfo, InViewMessage Msg)
        {
            var httpWebRequest = (HttpWebRequest) WebRequest.Create(networkInfo.baseUrl + "AddInViewMessage");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);


            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(Msg);
                streamWriter.Write(result);
                streamWriter.Flush();
                // Closing the writer here closes the request stream, which ends the body before
                // GetResponse; the using block's later Dispose then does nothing more.
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);

                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Gets a list of InView Messages
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="startdate">Start of date range, datetime with no time</param>
        /// <param name="enddate">End of date range, datetime with no time</param>
        /// <returns>List of InView Messages of the given Date Range</returns>
        public static List<InViewMessage> GetInViewMessages(NetworkInfo networkInfo, DateTime startdate,
            DateTime enddate)
        {
            // The range is sent as two path segments in invariant-culture "yyyy-MM-dd HH:mm:ss",
            // so 1 March 2024 becomes "2024-03-01 00:00:00" whatever the machine's culture; the
            // space and colons go into the URL as they stand because HtmlEncode only rewrites HTML
            // characters such as & < > and quotes, not URL-reserved ones.
            var startString = WebUtility.HtmlEncode(startdate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            var endString = WebUtility.HtmlEncode(enddate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));

            var httpWebRequest =
                (HttpWebRequest)
                    WebRequest.Create(networkInfo.baseUrl + "GetInViewMessages/" + startString + "/" + endString);
            
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            
            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var responseText = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<InViewMessage>>(responseText);

                return responseObject;
            }
        }

        /// <summary>
        /// Gets a class mark from form ID
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FormId">Form Print ID to get class mark for</param>
        /// <returns>List of ClassMarkSessionMark class</returns>
        public static List<ClassMarkSessionMark> GetClassMarkSessionMarks(NetworkInfo networkInfo, string FormId)
        {
            // FormId goes into the path as given with no URL encoding, so a value containing "/"
            // or "?" changes the route.
            var httpWebRequest =
                (HttpWebRequest)
                    WebRequest.Create(networkInfo.baseUrl + "GetClassMarkSessionMarks/" + FormId);

            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);


            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var responseText = streamReader.ReadToEnd();
                var responseObject =
                    JsonConvert.DeserializeObject<List<ClassMarkSessionMark>>(responseText);

                return responseObject;
            }
        }

        /// <summary>
        /// Writes class marks to the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="sessionMarks">List of ClassMarkSessionMark from Norletra Core to store</param>
        /// <returns>bool providing success state of the operation</returns>
        public static bool WriteClassMarkSessionMarks(NetworkInfo networkInfo, List<ClassMarkSessionMark> sessionMarks)
        {
            var httpWebRequest = (HttpWebRequest) WebRequest.Create(networkInfo.baseUrl + "WriteClassMarkSessionMarks");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);


            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(sessionMarks);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    // The reply is a bare JSON true or false; any other body makes
                    // DeserializeObject throw instead of returning false.
                    var responseObject = JsonConvert.DeserializeObject<bool>(responseText);

                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Obtains entire FormAttendance table for syncing
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <returns>List of FormAttendance Objects</returns>
        public static List<FormAttendance> GetEntireAttendance(NetworkInfo networkInfo)
        {
            // Returns the whole table in one response, so memory use grows with the table size.
            var httpWebRequest =
                (HttpWebRequest)
                    WebRequest.Create(networkInfo.baseUrl + "GetEntireAttendance");

            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);


            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var responseText = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<FormAttendance>>(responseText);

                return responseObject;
            }
        }

        /// <summary>
        /// Gets a list of the DBSRecords which have been updated since a certain date range.
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FromDate">Date to start polling DBSRecords from</param>
        /// <param name="ToDate">Date to poll DBSRecords up to</param>
        /// <returns>List of DBSRecords in the given date range</returns>
        public static List<DBSRecord> GetDBSChanged(NetworkInfo networkInfo, DateTime FromDate, DateTime ToDate)
        {
            // Unlike GetInViewMessages, no culture is passed here, so the current culture's date
            // and time separators are used; on a culture whose time separator is not ":" the
            // server receives a different string. The ".fff" adds milliseconds, e.g. "2024-03-01
            // 09:05:07.250", so two polls a fraction of a second apart still give distinct bounds.
            var fromDateString = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            var toDateString = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            // The final true passed to CreateWebRequest is kept as the other date-range polls pass
            // it; the request is built and run by Helpers rather than inline, so headers and proxy
            // come from there instead of from this method.
            return Helpers.RunWebRequest<List<DBSRecord>>(
                Helpers.CreateWebRequest(networkInfo, "GET",
                    $"ObtainDBSRecordsByLastUpdated/{fromDateString}/{toDateString}", true));
        }

        /// <summary>
        /// Gets a list of BasicPreBookedDetails which have been updated since a certain date range. Does not return
        /// all prebooked details.
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FromDate">Date to start polling BasicPreBookedDetails from</param>
        /// <param name="ToDate">Date to poll BasicPreBookedDetails up to</param>
        /// <returns>List of BasicPreBookedDetails in the given date range</returns>
        public static List<BasicPreBookedDetails> GetPreBookedChanged(NetworkInfo networkInfo, DateTime FromDate,
            DateTime ToDate)
        {
            // Same culture-dependent, millisecond-precision format as GetDBSChanged; keep all the
            // change-polling methods on one format so a ToDate reused as the next FromDate matches
            // exactly.
            var fromDateString = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            var toDateString = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            return Helpers.RunWebRequest<List<BasicPreBookedDetails>>(
                Helpers.CreateWebRequest(networkInfo, "GET",
                    $"GetPreBookedEntitiesChangedByDate/{fromDateString}/{toDateString}", true)
                );
        }

        /// <summary>
        /// Gets the activity of pre booked visitors between a date range
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FromDate">Date to get activity from</param>
        /// <param name="ToDate">Date to get activity up to</param>
        /// <returns>List of VisitorActivity objects of the given date range</returns>
        public static List<VisitorActivity> GetPreBookedActivityByDate(NetworkInfo networkInfo, DateTime FromDate,
            DateTime ToDate)
        {
            // Same date format as the other activity and change polls, built from the current
            // culture with milliseconds.
            var fromDateString = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            var toDateString = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            return Helpers.RunWebRequest<List<VisitorActivity>>(
                Helpers.CreateWebRequest(networkInfo, "GET",
                    $"GetPrebookActivityByDate/{fromDateString}/{toDateString}", true)
                );
        }

        /// <summary>
        /// Gets a list of Visitor Entities changed between a time range
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FromDate">Date to get changes from</param>
        /// <param name="ToDate">Date to get changes up to</param>
        /// <returns>List of ExtendedVisitorDetails class</returns>
        public static List<ExtendedVisitorDetails> GetVisitorsChanged(NetworkInfo networkInfo, DateTime FromDate,
            DateTime ToDate)
        {
            // Same date format as GetDBSChanged; the range selects by last-updated time, not by
            // visit time.
            var fromDateString = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            var toDateString = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            return Helpers.RunWebRequest<List<ExtendedVisitorDetails>>(
                Helpers.CreateWebRequest(networkInfo, "GET",
                    $"GetVisitorEntitiesByLastUpdated/{fromDateString}/{toDateString}", true)
                );
        }

        /// <summary>
        /// Gets a list of visitors who have had activity between a date range
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="FromDate">Date to get changes from</param>
        /// <param name="ToDate">Date to get changes up to</param>
        /// <returns>List of ExtendedVisitorDetails class</returns>
        public static List<ExtendedVisitorDetails> GetVisitorActivityChanged(NetworkInfo networkInfo,
            DateTime FromDate, DateTime ToDate)
        {
            // Same date format as GetVisitorsChanged, but this route selects by activity date, so
            // a visitor can appear here without appearing there and the reverse.
            var fromDateString = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            var toDateString = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            return Helpers.RunWebRequest<List<ExtendedVisitorDetails>>(
                Helpers.CreateWebRequest(networkInfo, "GET",
                    $"GetVisitorEntitiesByActivityDate/{fromDateString}/{toDateString}", true)
                );
        }

        /// <summary>
        /// Adds a department to the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Dest">SelvoNia.Structures.Department class instance representing the department to add</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> AddDepartment(NetworkInfo networkInfo, Department Dest)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddDepartment");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);


            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // Same write, close, then read order as the other POST methods.
            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(Dest);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);
                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Removes a department from the database (and any associated working hours)
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="DeptId">ID of the department to delete</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> DeleteDepartment(NetworkInfo networkInfo, string DeptId)
        {
            // DELETE with no body; the id is appended unencoded, so an empty DeptId produces
            // "DeleteDepartment/" and hits a different route.
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteDepartment/" + DeptId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Gets a list of all existing departments
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <returns>List of SelvoNia.Structures.Department</returns>
        public static List<Department> ListDepartments(NetworkInfo networkInfo)
        {
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListDepartments");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<Department>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Adds working hours for a given department
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="WH">List of WorkingHours class, with each item in the list representing a distinct day</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> AddWorkingHours(NetworkInfo networkInfo, List<WorkingHours> WH)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddWorkingHours");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            // Each list item is one day of hours; the whole list is sent as one JSON array in a
            // single request.
            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(WH);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);
                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Deletes a set of working hour records from the given ID
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Id">ID of the deletion record (obtained from ListWorkingHours)</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> DeleteWorkingHours(NetworkInfo networkInfo, string Id)
        {
            // Id is the record id returned by ListWorkingHours, appended to the path without
            // encoding.
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteWorkingHours/" + Id);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Gets working hours set for a department
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="DBSID">ID of the department to get hours for</param>
        /// <returns>List of WorkingHours representing a "week"</returns>
        public static List<WorkingHours> ListWorkingHours(NetworkInfo networkInfo, string DBSID)
        {
            // Despite its name, DBSID is the department id; the route is keyed by department.
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListWorkingHours/" + DBSID);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<WorkingHours>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Adds an absence entity to the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Abs">SelvoNia.Structures.Absence class representing the absence to add to the database</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> AddAbsence(NetworkInfo networkInfo, SelvoNia.Structures.Absence Abs)
        {
            // The parameter type is fully qualified, which keeps it bound to the structures
            // namespace's Absence whatever else is in scope.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddAbsence");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(Abs);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);
                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Deletes an absence entity from the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Id">GUID of the absence to be removed</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> DeleteAbsence(NetworkInfo networkInfo, string Id)
        {
            // Id is appended as text, so it is sent exactly as the caller formats it.
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteAbsence/" + Id);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Gets a list of all registered absence records
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <returns>List of SelvoNia.Structures.Absence instances</returns>
        public static List<Absence> ListAbsence(NetworkInfo networkInfo)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListAbsence");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<List<Absence>>(result);
                return responseObject;
            }
        }

        /// <summary>
        /// Adds an absence type to the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="AT">SelvoNia.Structures.AbsenceType instance with details of the absence type to add</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> AddAbsenceType(NetworkInfo networkInfo, AbsenceType AT)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddAbsenceType");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                var result = JsonConvert.SerializeObject(AT);
                streamWriter.Write(result);
                streamWriter.Flush();
                streamWriter.Close();

                using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    var responseText = streamReader.ReadToEnd();
                    var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(responseText);
                    return responseObject;
                }
            }
        }

        /// <summary>
        /// Deletes an absence type from the database
        /// </summary>
        /// <param name="networkInfo">Network information class instance containing apiinfo and authentication details for server API</param>
        /// <param name="Id">GUID of the absence type to be removed</param>
        /// <returns>Dictionary string of success status of the operation</returns>
        public static Dictionary<string, string> DeleteAbsenceType(NetworkInfo networkInfo, string Id)
        {
            // Same unencoded path id as the other deletes; the server reply shape matches
            // AddAbsenceType.
            var httpWebRequest =  (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteAbsenceType/" + Id);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                var result = streamReader.ReadToEnd();
                var responseObject = JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
                return responseObject;
            }
        }
    }
}
