namespace GallaLia
{
    using SelvoNia.Structures;
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Globalization;
    using global::System.IO;
    using global::System.Net;
    using Newtonsoft.Json;

    /// <summary>
    /// This class contains all of the functions which actually call the NorletraCore API, 
    /// everything in this section is fully client independent and can be lifted out of this 
    /// dll and used entirely independently if desired
    /// </summary>
    public sealed partial class ClientFunctions
    {

        //Recurring event controller

        /// <summary>
        /// Adds a new event to be repeated on a regular schedule
        /// </summary>
        /// <param name="PBEvent"><see cref="RecurringEventDetails"/> object describing the event to be created. Make sure to specify the event start date, time and duration, the type of event, color, icon, and shortname used to identify the event in the schedule. The RecurringEvent object allows for more options than are exposed via the basic regular event object eg multiple days of the week, and selection of weeks in a month eg first tuesday of the month. ignore the ID field of the object, the ID will be populated for you on response</param>
        /// <returns>class containing the ID of the newly added event, as a string</returns>
        public static Dictionary<string, string> AddRecurringEvent(NetworkInfo networkInfo, RecurringEventDetails PBEvent)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddRecurringEvent");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            // These four credential headers are added to every request in this class. A call made
            // without them reaches the server unauthenticated.
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            // The proxy is set before the request stream or response is opened, because the
            // connection is made at that point.
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // The object is serialized with default Json.NET settings, so every public
                // property is sent, including the ID and any nulls. The server assigns the real
                // ID.
                string json = JsonConvert.SerializeObject(PBEvent);

                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();
                // The response is requested only after the writer has been closed. Closing the
                // writer closes the request stream, which completes the body that is sent. The
                // second Close from the using block's Dispose is allowed on a StreamWriter.
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    // GetResponse throws a WebException for non-success status codes, so this
                    // deserialization only runs for responses the server reports as successful. A
                    // response body of "null" yields a null dictionary.
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Deletes a recurring event specified by ID
        /// </summary>
        /// <param name="EventID">ID of event to delete</param>
        /// <returns>class containing messages and status code if any errors were encountered</returns>
        public static Dictionary<string, string> DeleteRecurringEvent(NetworkInfo networkInfo, string EventID)
        {
            // The ID is appended to the path without any escaping. An ID that contains '/', '?' or
            // '#' would change which route the server sees, so IDs are expected to be plain
            // path-safe tokens.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteRecurringEvent/" + EventID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // No body is written for this DELETE. The writer only wraps the request stream,
                // which is closed empty before the response is fetched.
                streamWriter.Close();
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Gets details of a recurring event specified by id
        /// </summary>
        /// <param name="EventId">id of event to get</param>
        /// <returns>The event with the ID requested, profile will be null if no matching event was found</returns>
        public static RecurringEventDetails GetRecurringEvent(NetworkInfo networkInfo, string EventId)
        {
            // A missing event is reported as a null object rather than an exception, according to
            // the method's own documentation.
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "GetRecurringEvent/" + EventId, true);
            return Helpers.RunWebRequest<RecurringEventDetails>(httpWebRequest);
        }

        /// <summary>
        /// List all recurring events
        /// </summary>
        public static List<RecurringEventDetails> GetRecurringEvents(NetworkInfo networkInfo)
        {
            // An empty schedule comes back as an empty list when the server returns "[]".
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "GetRecurringEvents", true);
            return Helpers.RunWebRequest<List<RecurringEventDetails>>(httpWebRequest);
        }

        //Pupil Group Membership Endpoints

        /// <summary>
        /// Adds a new Pupil Group to the system
        /// </summary>
        /// <param name="PupilGroup"><see cref="PupilGroup"/> object describing the new group to be added. Ignore the ID field of the object, the ID will be populated for you on response</param>
        /// <returns>class containing the ID of the newly added group, as a string</returns>
        public static Dictionary<string, string> AddPupilGroup(NetworkInfo networkInfo, PupilGroup PupilGroup)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddPupilGroup");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // The ID on the group object is ignored by the server on insert. The reply carries
                // the new ID as a string.
                string json = JsonConvert.SerializeObject(PupilGroup);

                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Adds a pupil to a pupil group
        /// </summary>
        /// <param name="PupilID">Id of pupil to add</param>
        /// <param name="GroupID">Id of group to add pupil to</param>
        /// <returns>class containing the response message and any error messages if applicalbe</returns>
        public static Dictionary<string, string> AddPupilToGroup(NetworkInfo networkInfo, string PupilID, string GroupID)
        {
            // The pupil ID comes first and the group ID second. Swapping the arguments still
            // builds a valid-looking URL, so the order matters. Neither value is escaped.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddPupilToGroup/" + PupilID + "/" + GroupID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // Nothing is written for this POST. Both IDs travel in the path, and the body is
                // the empty request stream.
                streamWriter.Close();
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Return a list of pupil groups from library
        /// </summary>
        /// <param name="ShowDisabled">Flag to indicate whether to return enabled,disabled or all groups, should be left out for most applications</param>
        public static List<PupilGroup> ListPupilGroups(NetworkInfo networkInfo, bool ShowDisabled)
        {
            // Concatenating a bool produces "True" or "False", so the route ends in one of those
            // two words.
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "ListPupilGroups/" + ShowDisabled, true);
            return Helpers.RunWebRequest<List<PupilGroup>>(httpWebRequest);
        }


        /// <summary>
        /// Deletes a pupil group specified by ID
        /// </summary>
        /// <param name="GroupId">ID of pupil group to delete</param>
        /// <returns>class containing messages and status code if any errors were encountered</returns>
        public static Dictionary<string, string> DeletePupilGroup(NetworkInfo networkInfo, string GroupId)
        {
            // Unlike the recurring-event delete, no request stream is opened here. The response is
            // read directly.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeletePupilGroup/" + GroupId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // Every HTTP failure surfaces as a WebException from GetResponse before anything is
            // read.
            using (var streamReader = new StreamReader(((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Return a list of pupil group members
        /// </summary>
        /// <param name="GroupId">Id of pupil group to get memebership for</param>
        public static List<PupilGroupMember> ListPupilGroupMembers(NetworkInfo networkInfo, string GroupId)
        {
            // The group ID is appended unescaped to the path.
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "ListPupilGroupMembers/" + GroupId, true);
            return Helpers.RunWebRequest<List<PupilGroupMember>>(httpWebRequest);
        }

        /// <summary>
        /// Return a list of pupil groups members currently signed out
        /// </summary>
        /// <param name="GroupId">Id of pupil group to get memebership for</param>
        public static List<PupilGroupMember> ListPupilGroupMembersSignedOut(NetworkInfo networkInfo, string GroupId)
        {
            // This takes the same group ID as ListPupilGroupMembers but selects only members
            // currently signed out.
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "ListPupilGroupMembersSignedOut/" + GroupId, true);
            return Helpers.RunWebRequest<List<PupilGroupMember>>(httpWebRequest);
        }

        /// <summary>
        /// Return a list of pupil groups a pupil belongs to
        /// </summary>
        /// <param name="PupilId">Id of pupil to retrieve groups for</param>
        public static List<PupilGroup> ListPupilGroupsBelongedTo(NetworkInfo networkInfo, string PupilId)
        {
            // No content type is set because a GET sends no body.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListPupilGroupsBelongedTo/" + PupilId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // The response is disposed here by the using block, which releases the connection once
            // the body has been read.
            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    // An empty JSON array gives an empty list. A literal null body gives null.
                    return JsonConvert.DeserializeObject<List<PupilGroup>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Remove a pupil from group
        /// </summary>
        /// <param name="PupilId">Id of pupil to remove</param>
        /// <param name="GroupId">Id of group to remove from</param>
        public static Dictionary<string, string> DeletePupilFromGroup(NetworkInfo networkInfo, string PupilId, string GroupId)
        {
            // The route order is pupil then group, the same as AddPupilToGroup. Both values go
            // into the path unescaped.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeletePupilFromGroup/" + PupilId + "/" + GroupId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        //Destinations Controller

        /// <summary>
        /// Adds a new destination
        /// </summary>
        /// <param name="Dest"><see cref="Destination"/> object describing the new destination to be added. Ignore the ID field of the object, the ID will be populated for you on response</param>
        /// <returns>class containing the ID of the newly added destination, as a string</returns>
        public static Dictionary<string, string> AddDestination(NetworkInfo networkInfo, Destination Dest)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddDestination");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // The destination is serialized with default settings, so its whole object graph
                // is sent.
                string json = JsonConvert.SerializeObject(Dest);

                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Deletes a destination specified by ID
        /// </summary>
        /// <param name="DestId">ID of destination to delete</param>
        /// <returns>class containing messages and status code if any errors were encountered</returns>
        public static Dictionary<string, string> DeleteDestination(NetworkInfo networkInfo, string DestId)
        {
            // The destination ID goes straight into the path, so it must not contain path-breaking
            // characters.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteDestination/" + DestId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamReader = new StreamReader(((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Return a list of destinations from library
        /// </summary>
        /// <param name="ShowDisabled">Flag to indicate whether to return enabled,disabled or all destinations, should be left out for most applications</param>
        /// <returns>List of <see cref="Destination"/> object for the system</returns>
        public static List<Destination> ListDestinations(NetworkInfo networkInfo, bool ShowDisabled)
        {
            // As with the pupil group list, the flag is appended as "True" or "False".
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "ListDestinations/" + ShowDisabled, true);
            return Helpers.RunWebRequest<List<Destination>>(httpWebRequest);
        }

        //Group Tracking Controller

        /// <summary>
        /// Lists off all group tracking activities in the system for the time period specified
        /// </summary>
        public static List<GroupTrackingActivity> ListGroupTrackingActivity(NetworkInfo networkInfo, DateTime FromDate, DateTime ToDate, bool ShowCompleted)
        {
            // The dates are formatted with the invariant culture so the path always uses this
            // layout, whatever the machine's locale. The layout gives a space, colons and a dot,
            // for example "yyyy-MM-dd HH:mm:ss.fff". HtmlEncode only replaces HTML-special
            // characters such as &, < and >, so these characters reach the URL unchanged.
            string encodedFromDate = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string encodedToDate = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            // The route segments are ordered from, to, completed. The bool is rendered by
            // string.Format as "True" or "False", with a capital first letter.
            string requestString = string.Format("ListGroupTrackingActivity/{0}/{1}/{2}", encodedFromDate, encodedToDate, ShowCompleted);
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", requestString, true);
            return Helpers.RunWebRequest<List<GroupTrackingActivity>>(httpWebRequest);
        }

        /// <summary>
        /// Get a dictionary of attendance instance id/and time stamp for displaying pupils last group tracking activity
        /// </summary>
        public static Dictionary<string, DateTime> PupilGroupActivityStatusSummary(NetworkInfo networkInfo, string ActId)
        {
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "PupilGroupActivityStatusSummary/" + ActId, true);
            // Json.NET parses each timestamp string into a DateTime. Its Kind follows any offset
            // or 'Z' in the text, or is Unspecified when the text has neither.
            return Helpers.RunWebRequest<Dictionary<string, DateTime>>(httpWebRequest);
        }

        /// <summary>
        /// Get the summary data required to diaplay on the group page
        /// </summary>
        public static List<TrackingSummary> TodaysGroupTrackingSummaryController(NetworkInfo networkInfo)
        {
            // The server decides what "today" means from its own clock. No date is sent from the
            // client.
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", "TodaysGroupTrackingSummary", true);
            return Helpers.RunWebRequest<List<TrackingSummary>>(httpWebRequest);
        }

        /// <summary>
        /// Add a new group tracking activity
        /// </summary>
        /// <param name="Activity">The group activity instance to be added</param>
        public static Dictionary<string, string> AddGroupTrackingActivity(NetworkInfo networkInfo, GroupTrackingActivity Activity)
        {
            // The steps run inside out: build the POST, serialize the activity into its body, then
            // send it and read the reply as a string dictionary.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddGroupTrackingActivity", true), Activity));
        }

        //Other endpoints

        /// <summary>
        /// Checks a given request ID - this allows for requests requiring additional processing time to be made and checked independently later
        /// eg the UpdatePupilsFromMIS endpoint
        /// </summary>
        public static Dictionary<string, object> CheckRequest(NetworkInfo networkInfo, string RequestId)
        {
            // The request ID is the value handed back by long-running calls such as
            // UpdatePupilsFromMIS. It is inserted into the path unescaped.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "CheckRequest/" + RequestId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    // The values are typed as object, so Json.NET hands back long for whole
                    // numbers, double for decimals, and JObject or JArray for nested structures.
                    // Callers must cast or convert each value to match the shape the server
                    // returns for the request.
                    return JsonConvert.DeserializeObject<Dictionary<string, object>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Should return a message body describing various details about the NorletraCore codebase being tested, this is currently 
        /// a test endpoint and should be expected to be buggy so there are no reliances on it by any service integrations 
        /// </summary>
        public static Dictionary<string, string> MISTest(NetworkInfo networkInfo)
        {
            // This diagnostic call uses the same credential headers as the production calls.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "MISTest");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Test endpoint
        /// </summary>
        public static Dictionary<string, string> TestAnywhere(NetworkInfo networkInfo)
        {
            // The same header and proxy setup applies here as in every other call in this class.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "TestAnywhere");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Call this to get new pupils imported/created in background
        /// Uses MIS access config setup from web interface admin/system config 
        /// </summary>
        public static Dictionary<string, string> UpdatePupilsFromMIS(NetworkInfo networkInfo)
        {
            // This is a GET that starts a background import on the server. Calling it again may
            // queue another run, and its progress is polled through CheckRequest.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UpdatePupilsFromMIS");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Call this to get new staff imported/created in background
        /// Uses MIS access config setup from web interface admin/system config 
        /// </summary>
        public static Dictionary<string, string> UpdateStaffFromMIS(NetworkInfo networkInfo)
        {
            // This works like UpdatePupilsFromMIS but imports staff. The same polling through
            // CheckRequest applies.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UpdateStaffFromMIS");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }
        /// <summary>
        /// Posts an external mark serialized as JSON and returns the server's reply as string
        /// pairs.
        /// </summary>
        public static Dictionary<string, string> AddExternalMark(NetworkInfo networkInfo, ExternalMark Mark)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddExternalMark");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                // The whole mark, including its ID, is serialized. The server uses the stored ID
                // to track the mark afterwards.
                string json = JsonConvert.SerializeObject(Mark);

                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();
                var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Removes the specified external mark from the system
        /// </summary>
        /// <param name="ID">The id of the external mark to remove from the system</param>
        public static Dictionary<string, string> DeleteExternalMark(NetworkInfo networkInfo, int ID)
        {
            // The int ID is turned into text by concatenation, so for example 42 becomes
            // ".../DeleteExternalMark/42".
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteExternalMark/" + ID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            // This follows the same pattern as the other deletes: the response stream is read
            // straight away, and the response object itself is not wrapped in a using block.
            using (var streamReader = new StreamReader(((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Get all the marks in the system
        /// </summary>
        public static List<ExternalMark> GetExternalMarks(NetworkInfo networkInfo)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetExternalMarks");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    // A reply with no marks deserializes to an empty list, not null, as long as
                    // the server sends "[]".
                    return JsonConvert.DeserializeObject<List<ExternalMark>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Get all the marks recorded for a pupil within the current 24 hour period
        /// </summary>
        public static List<ExternalMark> GetTodaysMarksForPupil(NetworkInfo networkInfo, string PupilID)
        {
            // What counts as today is decided by the server from its own clock. The client sends
            // no date.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetTodaysMarksForPupil/" + PupilID);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<List<ExternalMark>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Get all the external marks of the type specified, may be a coded value as specified in the  LaCS
        /// spec or some custom value if that facility is enabled between you and the middleware provider
        /// </summary>
        /// <param name="MarkType">The mark type to retrieve( matching the optional types field in <see cref="ExternalMark"/>)</param>
        public static List<ExternalMark> GetExternalMarksByType(NetworkInfo networkInfo, string MarkType)
        {
            // The mark type is placed in the path as given. A custom type that contains '/' or
            // spaces would alter the route.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetExternalMarksByType/" + MarkType);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<List<ExternalMark>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Gets all the external marks with the specified exception state.
        /// </summary>
        public static List<ExternalMark> GetExternalMarksByExceptionState(NetworkInfo networkInfo, bool ExState)
        {
            // The exception state is sent as "True" or "False" through plain string concatenation.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetExternalMarksByExceptionState/" + ExState);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<List<ExternalMark>>(streamReader.ReadToEnd());
                }
            }
        }

    }
}
