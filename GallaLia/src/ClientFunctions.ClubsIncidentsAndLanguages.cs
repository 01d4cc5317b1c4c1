using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Globalization;
using SelvoNia.Structures;
using Newtonsoft.Json;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// Retrieves the change history that has occurred on a notification by its notificationId, including the notification’s 
        /// created and last modified data.
        /// </summary>
        /// <param name="NotificationID">The unique identifier of a notification.</param>
        /// <returns></returns>
        public static List<NotificationHistory> GetHistoryByNotificationId(NetworkInfo networkInfo, string NotificationID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetHistoryByNotificationId/" + NotificationID);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<NotificationHistory>>(data);
            }
        }

        /// <summary>
        /// Adds a new recurring club.  These recurring clubs can be attached to pupils so they can book in and out certain days of the week.
        /// </summary>
        /// <param name="RecurringClub"></param>
        /// <returns></returns>
        public static Dictionary<string, string> AddRecurringClub(NetworkInfo networkInfo, RecurringClub RecurringClub)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddRecurringClub");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string jsonString = JsonConvert.SerializeObject(RecurringClub);

                streamWriter.Write(jsonString);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string data = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
                }
            }
        }

        /// <summary>
        /// Retrieves all recurring clubs for display for every school.
        /// </summary>
        /// <returns></returns>
        public static List<RecurringClub> ListRecurringClubs(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListRecurringClubs");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<RecurringClub>>(data);
            }

        }

        /// <summary>
        /// Deletes a specific recurring club that is attached to pupils in a certain school by its unique club id.
        /// </summary>
        /// <param name="ClubId">The unique identifier for a recurring club.</param>
        /// <returns></returns>
        public static Dictionary<string, string> DeleteRecurringClub(NetworkInfo networkInfo, string ClubId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteRecurringClub/" + ClubId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";


            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }

        }

        /// <summary>
        /// Adds a new pupil to a specific recurring club within the specified school.
        /// </summary>
        /// <param name="ClubMember"></param>
        /// <returns></returns>
        public static Dictionary<string, string> AddClubMember(NetworkInfo networkInfo, ClubMember ClubMember)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddClubMember");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string jsonString = JsonConvert.SerializeObject(ClubMember);

                streamWriter.Write(jsonString);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string data = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
                }

            }
        }

        /// <summary>
        /// Provides a list of pupils attached to a specific recurring club per school using the club’s unique identifier.
        /// </summary>
        /// <param name="ClubId">The unique identifier of a recurring club.</param>
        /// <returns></returns>
        public static List<ClubMember> ListClubMembers(NetworkInfo networkInfo, string ClubId)
        {
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ListClubMembers/" + ClubId, true);

            return Helpers.RunWebRequest<List<ClubMember>>(request);
        }

        /// <summary>
        /// Provides a list of members from a list of clubs. Use with caution as full class lists can result in massive results files.
        /// </summary>
        /// <param name="ReturnActions">Whether to return the club actions with this club.</param>
        /// <param name="ReturnPupilInfo">Whether or not to return the club members in the result file</param>
        /// <param name="clubs">A list of club ids</param>
        /// <returns></returns>
        public static List<ClubMember> ListClubMembersByClubs(NetworkInfo networkInfo, Boolean ReturnActions, Boolean ReturnPupilInfo, List<string> clubs)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListClubMembersByClubs/" + ReturnActions.ToString() + "/" + ReturnPupilInfo.ToString());
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string jsonString = JsonConvert.SerializeObject(clubs);

                streamWriter.Write(jsonString);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string data = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<List<ClubMember>>(data);
                }

            }
        }

        /// <summary>
        /// Deletes the pupil from a recurring club for a specific school using the unique ids for both the club and pupil.
        /// </summary>
        /// <param name="ClubId">The unique identifier for a recurring club.</param>
        /// <param name="PupilId">The unique identifier for a pupil.</param>
        /// <returns></returns>
        public static Dictionary<string, string> DeleteClubMember(NetworkInfo networkInfo, string ClubId, string PupilId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteClubMember/" + ClubId + "/" + PupilId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }
        }

        /// <summary>
        /// Provides a list of actions on a specific recurring club including the days of the week pupils are booked into this club by its unique club identifier. 
        /// </summary>
        /// <param name="ClubId">The unique identifier for a recurring club.</param>
        /// <returns></returns>
        public static List<ClubActions> GetClubActions(NetworkInfo networkInfo, string ClubId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetClubActions/" + ClubId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<ClubActions>>(data);
            }

        }

        /// <summary>
        /// Adds a new incident item for monitoring in Child Protect. An incident is raised about a specific person. A person could be a staff member for causing harm to a child or group of children in some form in the care of the school/nursery which can be on the school grounds or off it during a school trip.
        /// </summary>
        /// <param name="Incident"></param>
        /// <returns></returns>
        public static Dictionary<string, string> AddIncident(NetworkInfo networkInfo, Incident Incident)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddIncident");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string jsonString = JsonConvert.SerializeObject(Incident);

                streamWriter.Write(jsonString);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string data = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
                }

            }
        }

        /// <summary>
        /// Deletes a specific incident.
        /// </summary>
        /// <param name="IncidentID">The unique identifier of a specific incident.</param>
        /// <returns></returns>
        public static Dictionary<string, string> DeleteIncident(NetworkInfo networkInfo, string IncidentID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteIncident/" + IncidentID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }

        }

        /// <summary>
        /// Provides a list of incidents that are currently open within child protect within a specific timeframe.
        /// </summary>
        /// <param name="DateFrom">The starting date to search for incidents.</param>
        /// <param name="DateTo">The end date to search for incidents.</param>
        /// <returns></returns>
        public static List<Incident> GetIncidentsByDateRange(NetworkInfo networkInfo, DateTime DateFrom, DateTime DateTo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetIncidentsByDateRange/" + DateFrom.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "/" + DateTo.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<Incident>>(data);
            }
        }

        /// <summary>
        /// Retrieves an incident using its unique identifier.
        /// </summary>
        /// <param name="IncidentID">The unique identifier of a specific incident.</param>
        /// <returns></returns>
        public static Incident GetIncidentById(NetworkInfo networkInfo, string IncidentID)
        {
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetIncidentById/" + IncidentID, true);

            return Helpers.RunWebRequest<Incident>(request);
        }

        /// <summary>
        /// Retrieves a person’s incidents within child protect using the person's id.
        /// </summary>
        /// <param name="PersonID">The unique identifier of a specific person.</param>
        /// <returns></returns>
        public static List<Incident> GetIncidentByPersonId(NetworkInfo networkInfo, string PersonID)
        {
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetIncidentByPersonId/" + PersonID, true);

            return Helpers.RunWebRequest<List<Incident>>(request);
        }

        /// <summary>
        /// Provides a list of child protect incidents depending on their pType. The pType is an identifier to tell which incident it belongs to.
        /// </summary>
        /// <param name="PType">The pType identifier.</param>
        /// <returns></returns>
        public static List<Incident> GetIncidentByType(NetworkInfo networkInfo, string PType)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetIncidentByType/" + PType);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<Incident>>(data);
            }

        }

        /// <summary>
        /// Provides a list of incident descriptions currently created within child protect for selecting upon creation or modification of individual incidents.
        /// </summary>
        /// <returns></returns>
        public static List<String> IncidentTypes(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "IncidentTypes");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<String>>(data);
            }
        }

        /// <summary>
        /// Provides a list of incident locations that are currently created within child protect for selecting upon creation or modification of individual incidents.
        /// </summary>
        /// <returns></returns>
        public static List<String> IncidentLocations(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "IncidentLocations");
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<List<String>>(data);
            }
        }

        /// <summary>
        /// Retrieves all the visitor company names between a date range.
        /// </summary>
        /// <param name="fromDate">From Date</param>
        /// <param name="toDate">To Date</param>
        /// <returns></returns>
        public static List<string> GetVisitorCompanyList(NetworkInfo networkInfo, DateTime fromDate, DateTime toDate)
        {
            string encodedFromDateString = WebUtility.HtmlEncode(fromDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string encodedToDateString = WebUtility.HtmlEncode(toDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string url = string.Format("GetVisitorCompanyList/{0}/{1}", encodedFromDateString, encodedToDateString);

            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", url, true);

            return Helpers.RunWebRequest<List<string>>(request);
        }

        /// <summary>
        /// Retrieves all the visitor list of names between a date range.
        /// </summary>
        /// <param name="fromDate">From Date</param>
        /// <param name="toDate">To Date</param>
        /// <returns></returns>
        public static List<VisitorQuickPick> GetVisitorNameList(NetworkInfo networkInfo, DateTime fromDate, DateTime toDate)
        {
            string encodedFromDateString = WebUtility.HtmlEncode(fromDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string encodedToDateString = WebUtility.HtmlEncode(toDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string url = string.Format("GetVisitorNameList/{0}/{1}", encodedFromDateString, encodedToDateString);

            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", url, true);

            return Helpers.RunWebRequest<List<VisitorQuickPick>>(request);
        }



        /// <summary>
        /// NORLETRA OMNI ONLY: Gets the translation for a given iso-code and property type, 
        /// </summary>
        /// <param name="translationData"></param>
        /// <returns></returns>
        public static string GetTranslation(NetworkInfo networkInfo, Translation translationData)
        {
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "GetTranslation", true);

            return Helpers.RunWebRequest<string>(Helpers.WriteToWebRequest(request, translationData));
        }

        public static List<Language> getLanguages(NetworkInfo networkInfo, bool IncludeDisabled)
        {
            HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetLanguages/" + IncludeDisabled.ToString(), true);

            return Helpers.RunWebRequest<List<Language>>(request);
        }

        public static Dictionary<string, string> SetLanguageInUse(NetworkInfo networkInfo, string IsoCode, bool InUse)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "SetLanguageInUse/" + IsoCode + "/" + InUse.ToString());
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }
        }


        /// <summary>
        /// Adhoc. Deletes an adhoc group member.
        /// </summary>
        /// <param name="MemberId">The unique identifier of an adhoc group member</param>
        /// <returns></returns>
        public static Dictionary<string, string> DeleteGroupMember(NetworkInfo networkInfo, string MemberId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteGroupMember/" + MemberId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }
        }

        /// <summary>
        /// Adhoc. An adhoc group is a custom group created by a member of staff to hold a temporary set of pupils, created for a classwcreate.
        /// Deletes an adhoc group.
        /// </summary>
        /// <param name="GroupId">The unique identifier of an adhoc group</param>
        /// <returns></returns> 
        public static Dictionary<string, string> DeleteGroup(NetworkInfo networkInfo, string GroupId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteGroup/" + GroupId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(data);
            }
        }

        /// <summary>
        /// Report Builder. Provides the ability to upload a report template, which has been created outside of Report Builder, directly into Focus using the API.
        /// </summary>
        /// <param name="reportData"></param>
        /// <returns></returns>
        public static bool UploadReportToCloud(NetworkInfo networkInfo, UploadReportToCloudObject reportData)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UploadReportToCloud");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";


            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string jsonString = JsonConvert.SerializeObject(reportData);

                streamWriter.Write(jsonString);
                streamWriter.Flush();
                streamWriter.Close();

                using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
                {
                    string data = streamReader.ReadToEnd();
                    return JsonConvert.DeserializeObject<bool>(data);
                }
            }
        }

        /// <summary>
        /// Report Builder. Provides the ability to generate a Report Builder report and turn it from UTF 16 to UTF 8.
        /// </summary>
        /// <param name="Eid"></param>
        /// <param name="ReportId"></param>
        /// <returns></returns>
        public static string GenerateReport(NetworkInfo networkInfo, string Eid, string ReportId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GenerateReport/" + Eid + "/" + ReportId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<string>(data);
            }
        }

        /// <summary>
        /// Report Builder. Removes a Report Builder Report from the cloud storage.
        /// </summary>
        /// <param name="Eid"></param>
        /// <param name="ReportId"></param>
        /// <returns></returns>
        public static bool RemoveReportFromCloud(NetworkInfo networkInfo, string Eid, string ReportId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "RemoveReportFromCloud/" + Eid + "/" + ReportId);
            httpWebRequest.Method = "GET";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (StreamReader streamReader = new StreamReader(httpWebRequest.GetResponse().GetResponseStream()))
            {
                string data = streamReader.ReadToEnd();
                return JsonConvert.DeserializeObject<bool>(data);
            }
        }

    }
}
