using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using SelvoNia.Structures;
using System.DirectoryServices.AccountManagement;
using System.DirectoryServices;
using System.Globalization;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {

        #region PersonnelInformation


        /// <summary>
        /// Gets a list of records of everyone who has signed in
        /// </summary>
        public static List<DBSRecord> GetSignedInPersonnel(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetSignedInPersonnel");
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<DBSRecord>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Gets the recorded face data for the provided date 
        /// </summary>
        /// <param name="DateNeeded">
        /// Required.
        /// The date from which records are needed
        /// </param>
        public static List<FaceData> GetFaceDataByDate(NetworkInfo networkInfo, DateTime DateNeeded)
        {
            string dateString = WebUtility.HtmlEncode(DateNeeded.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));

            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetFaceDataByDate/" + dateString);
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<FaceData>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// For the provided group id and event id combine to remove all existing group members
        /// </summary>
        /// <param name="GroupID">
        /// Required.
        /// The id of the group whose members are to be removed
        /// </param>
        /// <param name="EventID">
        /// Required.
        /// The event id the group is to be removed from
        /// </param>
        public static Dictionary<string, string> RemoveGroupMembersFromEvent(NetworkInfo networkInfo, int GroupID, string EventID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "RemoveGroupMembersFromEvent/" + GroupID.ToString() + "/" + EventID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }
        #endregion

        #region File Upload

        /// <summary>
        /// Get information about a file by its name
        /// </summary>
        /// <param name="Filename">
        /// Required
        /// The name of the file to be retrieved
        /// </param>
        /// <param name="UsedBy">
        /// Required.
        /// UserID to associate downloaded file with
        /// </param>
        /// <returns>
        /// List of FileInfo
        /// </returns>
        public static List<SelvoNia.Structures.FileInfo> GetFileByName(NetworkInfo networkInfo, string Filename, string UsedBy)
        {
            string uri = string.Format("GetFileByName/{0}/{1}", Filename, UsedBy);
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", uri, true);
            return Helpers.RunWebRequest<List<SelvoNia.Structures.FileInfo>>(httpWebRequest);
        }
        #endregion

        #region System Errors

        /// <summary>
        /// Record errors that occur on the Frt
        /// </summary>
        /// <param name="errorObject">
        /// Required.
        /// The error to be recorded
        /// </param>
        public static Dictionary<string, string> AddSystemError(NetworkInfo networkInfo, SystemError errorObject)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddSystemError");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(errorObject);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Gets a list of unactioned system errors
        /// </summary>
        /// <param name="ShowImage">
        /// Required.
        /// Indicates if the image associated with the error is to be downloaded and shown
        /// </param>
        /// <param name="MinError">
        /// Required.
        /// Minimum value for the list
        /// </param>
        /// <param name="MaxError">
        /// Required.
        /// Maximum value the list l can reach
        /// </param>
        /// <returns>
        ///  List of SystemError
        /// </returns>
        public static List<SystemError> GetUnactionedSystemErrors(NetworkInfo networkInfo,bool ShowImage, int MinError, int MaxError)
        {
            string uri = string.Format("GetUnactionedSystemErrors/{0}/{1}/{2}", ShowImage, MinError, MaxError);
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest(networkInfo, "GET", uri, true);
            return Helpers.RunWebRequest<List<SystemError>>(httpWebRequest);
        }

        /// <summary>
        /// Get the image (presently stored in base 64) associated with the error
        /// </summary>
        /// <param name="ErrorID">
        /// Required.
        /// The error id the image is required for.
        /// </param>
        /// <returns>
        ///  The image as a base 64 string
        /// </returns>
        public static string GetErrorImage(NetworkInfo networkInfo, int ErrorID)
        {
            return Helpers.RunWebRequest<string>(Helpers.CreateWebRequest(networkInfo, "GET", "GetErrorImage/" + ErrorID.ToString(), true));

        }

        /// <summary>
        /// Set a system error as processed
        /// </summary>
        /// <param name="Id">
        /// Required.
        /// The id of the error to be set as processed
        /// </param>
        public static Dictionary<string, string> SetSystemErrorProcessed(NetworkInfo networkInfo, int Id)
        {
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "PUT", "SetSystemErrorProcessed/" + Id.ToString(), true));
        }

        /// <summary>
        /// Purge system errors set as processed before a given date
        /// </summary>
        /// <param name="DateToPurgeBefore">
        /// Required.
        /// Purge all records set as processed before this date
        /// </param>
        public static Dictionary<string, string> PurgeSystemErrorsBefore(NetworkInfo networkInfo, DateTime DateToPurgeBefore)
        {
            string dateString = WebUtility.HtmlEncode(DateToPurgeBefore.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "PurgeSystemErrorsBefore/" + dateString);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "PUT";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                streamWriter.Close();
                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }

        }

        #endregion

        #region Reports

        /// <summary>
        /// Add a new club
        /// </summary>
        /// <param name="Club">
        /// Required.
        /// The club to be added
        /// </param>
        public static Dictionary<string, string> addClub(NetworkInfo networkInfo, Club Club)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "addClub");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Club);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }

            }

        }

        /// <summary>
        /// List club occurences for the give time range
        /// </summary>
        /// <param name="StartDt">
        /// Required.
        /// The start date and time objects should being from
        /// </param>
        /// <param name="EndDt">
        /// Required.
        /// The end date and time objects need to be displayed by
        /// </param>
        /// <remarks>
        /// If an event repeats every day for a 50 day period that equates to 50 event occurences when displayed
        /// </remarks>
        public static List<Club> ListClubs(NetworkInfo networkInfo, DateTime StartDt, DateTime EndDt, bool ShowOnly)
        {

            string sDt = WebUtility.HtmlEncode(StartDt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string eDt = WebUtility.HtmlEncode(EndDt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            string uri = string.Format("ListClubs/{0}/{1}/{2}", sDt, eDt, ShowOnly);
            HttpWebRequest httpWebRequest = Helpers.CreateWebRequest (networkInfo, "GET", uri, true);
            return Helpers.RunWebRequest<List<Club>>(httpWebRequest);

        }

        public static Club GetClub(NetworkInfo networkInfo, string clubId)
        {
            return Helpers.RunWebRequest<Club>(Helpers.CreateWebRequest(networkInfo, "GET", "GetClub/" + clubId, true));
        }


        /// <summary>
        /// Delete the given club and as a result all club occurences
        /// </summary>
        /// <param name="ClubId">
        /// Required.
        /// The id of the club to be deleted
        /// </param>
        /// <returns>
        /// Dictionary string, string containing a sucess or fail
        /// </returns>
        public static Dictionary<string, string> DeleteClub(NetworkInfo networkInfo, string ClubId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteClub/" + ClubId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Add a new scheduled report
        /// </summary>
        public static Dictionary<string, string> AddScheduledReport(NetworkInfo networkInfo, ScheduledReport Report)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddScheduledReport");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Report);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }

            }

        }

        /// <summary>
        /// Gets the list of scheduled Reports
        /// </summary>
        /// <returns>
        ///  List of ScheduledReport
        /// </returns>
        public static List<ScheduledReport> GetScheduledReports(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetScheduledReports");
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<ScheduledReport>>(streamReader.ReadToEnd());
            }
        }

        public static Dictionary<string, string> DeleteScheduledReport(NetworkInfo networkInfo, int Id)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteScheduledReport/" + Id.ToString());
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Add a new entry to the ReportHistory table
        /// </summary>
        /// <param name="RptHist">
        /// Required.
        /// The entry to be written
        /// </param>
        /// <returns>
        ///Dictionary string, string
        ///Will contain a message detailing the success/failure of writing the report and any additional information detailing reasons for failure
        /// </returns>
        public static Dictionary<string, string> AddReportHistory(NetworkInfo networkInfo, ReportHistory RptHist)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddReportHistory");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(RptHist);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }

            }

        }

        /// <summary>
        /// Returns details from the ReportHistory table for a specific reportId
        /// </summary>
        /// <param name="ReportID">
        /// Required.
        /// The report id to view
        /// </param>
        /// <returns>
        ///  Object of type List
        /// </returns>
        public static List<ReportHistory> GetHistoryByReportId(NetworkInfo networkInfo, string ReportID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetHistoryByReportId/" + ReportID);
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<ReportHistory>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Returns details from the ReportHistory table for a specific ScheduledId
        /// </summary>
        /// <param name="ScheduledID">
        /// Required.
        /// The scheduled id to view
        /// </param>
        /// <returns>
        ///  Object of type List
        /// </returns>
        public static List<ReportHistory> GetHistoryByScheduledID(NetworkInfo networkInfo, int ScheduledID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetHistoryByScheduledID/" + ScheduledID.ToString());
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<ReportHistory>>(streamReader.ReadToEnd());
            }
        }

        public static Dictionary<string, string> AddFavouriteReport(NetworkInfo networkInfo, string ReportID, string UserID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddFavouriteReport/" + ReportID + "/" + UserID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                streamWriter.Close();
                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }
            }

        }

        /// <summary>
        /// Remove the designated report from the user's favourite reports
        /// </summary>
        /// <param name="UserID">
        /// Required.
        /// The user wanting the report removed
        /// </param>
        /// <param name="ReportID">
        /// Required.
        /// The report to be removed
        /// </param>
        /// <returns>
        ///Dictionary string, string
        ///Will contain a success/failure message
        /// </returns>
        public static Dictionary<string, string> DeleteFavouriteReport(NetworkInfo networkInfo, string UserID, string ReportID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteFavouriteReport/" + UserID + "/" + ReportID);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }

        }

        /// <summary>
        /// Gets a list of all report ids which have been designated by the user as a favourite report
        /// </summary>
        /// <param name="UserID">
        /// Required.
        /// The user who has favourites
        /// </param>
        /// <returns>
        ///  Object of type List
        /// </returns>
        public static List<string> ListFavouriteReports(NetworkInfo networkInfo, string UserID)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ListFavouriteReports/" + UserID);
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<string>>(streamReader.ReadToEnd());
            }
        }

        #endregion

        #region Notifications

        /// <summary>
        /// Add a new entry to the Notification
        /// </summary>
        /// <returns>
        ///Dictionary string, string
        ///Will contain details of the error and a success/failure message
        /// </returns>
        public static Dictionary<string, string> AddNotification(NetworkInfo networkInfo, Notification Notification)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddNotification");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(Notification);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }

            }

        }

        /// <summary>
        /// Gets the list of Notification
        /// </summary>
        /// <returns>
        /// Object of type List, List of Notification
        /// </returns>
        public static List<Notification> GetNotifications(NetworkInfo networkInfo)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetNotifications");
            httpWebRequest.Method = "GET";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<List<Notification>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Remove the designated Notification
        /// </summary>
        /// <param name="NotificationId">
        /// Required.
        /// Notification to be removed
        /// </param>
        /// <returns>
        ///Dictionary string, string
        ///Will contain a success/failure message
        /// </returns>
        public static Dictionary<string, string> DeleteNotification(NetworkInfo networkInfo, string NotificationId)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteNotification/" + NotificationId);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "DELETE";
            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);
            HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
            }
        }

        /// <summary>
        /// Add a new entry to the Notification History table
        /// </summary>
        /// <param name="NotHist">
        /// Required.
        /// The notification data being worked with
        /// </param>
        /// <returns>
        ///Dictionary string, string
        ///Will contain a message detailing the success/failure of the work along with any message
        /// </returns>
        public static Dictionary<string, string> AddNotificationHistory(NetworkInfo networkInfo, NotificationHistory NotHist)
        {
            ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
            HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddNotificationHistory");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";

            httpWebRequest.Headers.Add("Username", networkInfo.userName);
            httpWebRequest.Headers.Add("Password", networkInfo.userPassword);
            httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);
            httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);
            httpWebRequest.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(NotHist);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();

                HttpWebResponse httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    return JsonConvert.DeserializeObject<Dictionary<string, string>>(streamReader.ReadToEnd());
                }

            }

        }


        #endregion
    }
}
