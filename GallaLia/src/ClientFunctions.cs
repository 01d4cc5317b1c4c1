/*
 * A static client for a remote HTTP service. Every method turns one service operation into a
 * single request and hands back the decoded reply. The usual path has four steps: build a route
 * from the operation name plus slash-separated path segments, get an HttpWebRequest from
 * Helpers.CreateWebRequest (or CreateWebRequestNoAuth), write any body object with
 * Helpers.WriteToWebRequest, then read and convert the reply with Helpers.RunWebRequest<T> or
 * WebRequestResult. The class keeps no state of its own; each call creates a fresh request from
 * the NetworkInfo passed in. Free-text values go through EscapePathSegment, while booleans are
 * written with ToString, which gives "True" or "False".
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using SelvoNia.Structures;

namespace GallaLia
{
	public sealed partial class ClientFunctions
	{
		/// <summary>
		/// Follows the same GET pattern as its neighbours, but gets its string from
		/// Helpers.WebRequestResult, which takes no type argument. GetUserNameFromToken below uses
		/// the typed RunWebRequest&lt;string&gt; instead, so check both helpers before swapping one
		/// for the other. getStatus also uses WebRequestResult.
		/// </summary>
		public static string GetCurrentDatabaseName(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetCurrentDatabaseName", true);
			return Helpers.WebRequestResult(request);
		}

		/// <summary>
		/// The reply body is converted to a List&lt;string&gt; by RunWebRequest; the route carries
		/// no parameters.
		/// </summary>
		public static List<string> GetOrganisationalUnits(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetOrganisationalUnits", true);
			return Helpers.RunWebRequest<List<string>>(request);
		}

		public static string GetUserNameFromToken(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetUserNameFromToken", true);
			return Helpers.RunWebRequest<string>(request);
		}

		/// <summary>
		/// The user object is written into the request body before RunWebRequest is called.
		/// HttpWebRequest needs the request stream finished before the response is requested, so
		/// this order must stay the same in every POST below that sends a body.
		/// </summary>
		public static Dictionary<string, string> AddUser(NetworkInfo networkInfo, NorleTraUser userObject)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "AddUser", true);
			Helpers.WriteToWebRequest(request, userObject);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Makes one route segment from a value. Uri.EscapeDataString percent-encodes reserved
		/// characters, so "a/b c" becomes "a%2Fb%20c" and cannot split into two segments. A null
		/// value becomes an empty string, which gives a route such as "DeleteUser/" with nothing
		/// after the slash.
		/// </summary>
		internal static string EscapePathSegment(string value)
		{
			return value == null ? string.Empty : Uri.EscapeDataString(value);
		}

		/// <summary>
		/// Its parameters match the RemoteCertificateValidationCallback delegate, so it can be
		/// assigned wherever that callback is expected. Any reported policy error, such as a name
		/// mismatch or an untrusted chain, returns false.
		/// </summary>
		private static bool ValidateServerCertificate(object sender, X509Certificate certification, X509Chain chain, SslPolicyErrors sslPolicyErrors)
		{
			// As in the SIMS Connect client: the server certificate is accepted only when the
			// platform found no policy errors.
			return sslPolicyErrors == SslPolicyErrors.None;
		}

		/// <summary>
		/// A POST with no body: the id alone, escaped, is what the route carries.
		/// </summary>
		public static Dictionary<string, string> DeleteUser(NetworkInfo networkInfo, string UserID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "DeleteUser/" + EscapePathSegment(UserID), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Both values are escaped separately. A URL's ':' and '/' characters become %3A and %2F,
		/// so the whole URL stays inside one path segment instead of adding segments to the route.
		/// </summary>
		public static Dictionary<string, string> UpdateReleaseNotes(NetworkInfo networkInfo, string DBSID, string Url)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "UpdateReleaseNotes/" + EscapePathSegment(DBSID)+"/"+EscapePathSegment(Url), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Uses CreateWebRequestNoAuth, so this status check goes through the no-auth helper rather
		/// than the authenticated CreateWebRequest used by most methods.
		/// </summary>
		public static string getStatus(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequestNoAuth(networkInfo, "GET", "status", true);
			return Helpers.WebRequestResult(request);
		}

		/// <summary>
		/// Builds a seven-part route of the form
		/// getVisitorDetailsByDate/{start}/{end}/{True|False}/{True|False}/{True|False}/{siteId}.
		/// The three flags keep their parameter order: returnEvents, returnAnswers, reverseDate.
		/// Only siteId goes through EscapePathSegment.
		/// </summary>
		public static List<ExtendedVisitorDetails> getVisitorDetailsByDate(NetworkInfo networkInfo, DateTime startDate, DateTime finishDate, bool returnEvents, bool returnAnswers, bool reverseDate, string siteId)
		{

			// The invariant culture fixes Western digits and the given separators whatever the
			// thread culture is. The result contains only digits, '-', ':', '.' and one space,
			// none of which HtmlEncode changes.
			string startString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
			string endString = WebUtility.HtmlEncode(finishDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "getVisitorDetailsByDate/" + startString + "/" + endString + "/" + returnEvents.ToString() + "/" + returnAnswers.ToString() + "/" + reverseDate.ToString()+"/"+EscapePathSegment(siteId), true);
			return Helpers.RunWebRequest<List<ExtendedVisitorDetails>>(request);
		}

		/// <summary>
		/// Matches getVisitorDetailsByDate step for step; only the operation name at the start of
		/// the route differs.
		/// </summary>
		public static List<ExtendedVisitorDetails> getVisitorDetailsByDateImg(NetworkInfo networkInfo, DateTime startDate, DateTime finishDate, bool returnEvents, bool returnAnswers, bool reverseDate, string siteId)
		{

			string startString = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
			string endString = WebUtility.HtmlEncode(finishDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "getVisitorDetailsByDateImg/" + startString + "/" + endString + "/" + returnEvents.ToString() + "/" + returnAnswers.ToString() + "/" + reverseDate.ToString()+"/"+EscapePathSegment(siteId), true);
			return Helpers.RunWebRequest<List<ExtendedVisitorDetails>>(request);
		}

		/// <summary>
		/// For example, returnEvents true, returnAnswers false and siteId "s1" give the route
		/// getCurrentlySignedInVisitors/True/False/s1.
		/// </summary>
		public static List<ExtendedVisitorDetails> getCurrentlySignedInVisitors(NetworkInfo networkInfo, bool returnEvents, bool returnAnswers, string siteId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "getCurrentlySignedInVisitors/" + returnEvents.ToString() + "/" + returnAnswers.ToString()+"/"+EscapePathSegment(siteId), true);
			return Helpers.RunWebRequest<List<ExtendedVisitorDetails>>(request);
		}

		/// <summary>
		/// Builds its HttpWebRequest directly rather than through Helpers.CreateWebRequest. The
		/// only settings it applies itself are the method and the proxy returned by
		/// Helpers.ConfigureProxy.
		/// </summary>
		public static async Task<DateTime?> GetLatestVisitorSignInTimeByDBSIDAsync(NetworkInfo networkInfo, Guid dbsID)
		{
			// The operation name is appended straight after baseUrl with no separator added, so
			// baseUrl must already end with its trailing slash. The Guid is formatted in its
			// default hyphenated 36-character form.
			HttpWebRequest request = HttpWebRequest.CreateHttp(string.Format("{0}{1}/{2}", networkInfo.baseUrl, "GetLatestVisitorSignInTimeByDBSID", dbsID));
			request.Method = "GET";
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			// GetResponseAsync throws a WebException for an error status, so the method never
			// returns a value for a failed call. A body of JSON null deserializes to a null
			// DateTime?.
			using (WebResponse response = await request.GetResponseAsync())
			using (StreamReader reader = new StreamReader(response.GetResponseStream()))
				return JsonConvert.DeserializeObject<DateTime?>(await reader.ReadToEndAsync());
		}

		/// <summary>
		/// The match text is escaped as one segment, so spaces or slashes typed into a name search
		/// stay inside that segment.
		/// </summary>
		public static List<BasicVisitorDetails> VisitorsNamed(NetworkInfo networkInfo, string match)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "VisitorsNamed/" + EscapePathSegment(match), true);
			return Helpers.RunWebRequest<List<BasicVisitorDetails>>(request);
		}

		/// <summary>
		/// The image object travels in the body, written before the response is read, as with the
		/// other POSTs.
		/// </summary>
		public static Dictionary<string, string> addVisitorPhoto(NetworkInfo networkInfo, VisitorImage imageObject)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "addVisitorPhoto", true);
			Helpers.WriteToWebRequest(request, imageObject);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The Thumbnail flag is the last segment, for example GetVisitorPhoto/{id}/True.
		/// </summary>
		public static Dictionary<string, string> GetVisitorPhoto(NetworkInfo networkInfo, string visitorId, bool Thumbnail)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetVisitorPhoto/" + EscapePathSegment(visitorId) + "/" + Thumbnail.ToString(), true);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The parameter named request is the body object; the HttpWebRequest is held in
		/// webrequest, so the two are not interchangeable in this method.
		/// </summary>
		public static List<VisitorImage> GetVisitorPhotos(NetworkInfo networkInfo, getVisitorPhotosRequest request)
		{
			HttpWebRequest webrequest = Helpers.CreateWebRequest(networkInfo, "POST", "GetVisitorPhotos", true);
			Helpers.WriteToWebRequest(webrequest, request);

			return Helpers.RunWebRequest<List<VisitorImage>>(webrequest);
		}

		public static Dictionary<string, string> GetSetting(NetworkInfo networkInfo, string settingName)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetSetting/" + EscapePathSegment(settingName), true);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The route segment is "GetToggleSettingAsync" even though this method is synchronous; the
		/// name must match the service operation exactly.
		/// </summary>
		public static Dictionary<string, string> GetToggleSetting(NetworkInfo networkInfo, string settingName)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetToggleSettingAsync/" + EscapePathSegment(settingName), true);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> DelSetting(NetworkInfo networkInfo, string settingName)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "DelSetting/" + EscapePathSegment(settingName), true);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Sends data two ways: permission and pvalue as escaped path segments, and the user object
		/// as the body. The reply is converted back into a NorleTraUser.
		/// </summary>
		public static NorleTraUser SetUserPermission(NetworkInfo networkInfo, NorleTraUser user, string permission, string pvalue)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SetUserPermission/" + EscapePathSegment(permission) + "/" + EscapePathSegment(pvalue), true);
			Helpers.WriteToWebRequest(request, user);

			return Helpers.RunWebRequest<NorleTraUser>(request);
		}

		public static Dictionary<string, string> SetUserPassword(NetworkInfo networkInfo, string currentPassword, string newPassword)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SetUserPassword/" + EscapePathSegment(currentPassword) + "/" + EscapePathSegment(newPassword), true);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The reply is read as a bool by RunWebRequest&lt;bool&gt;; no arguments are sent.
		/// </summary>
		public static bool StartSync(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "StartSync", true);

			return Helpers.RunWebRequest<bool>(request);
		}


		/// <summary>
		/// Sends a DBSEvent body to the "MasterEventFromSlave" route and reads a bool.
		/// SlaveEventFromMaster below is identical except for the route, so the method chosen alone
		/// decides the direction.
		/// </summary>
		public static bool MasterEventFromSlave(NetworkInfo networkInfo, DBSEvent DBSEvent)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "MasterEventFromSlave", true);
			Helpers.WriteToWebRequest(request, DBSEvent);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static bool SlaveEventFromMaster(NetworkInfo networkInfo, DBSEvent DBSEvent)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SlaveEventFromMaster", true);
			Helpers.WriteToWebRequest(request, DBSEvent);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static Dictionary<string, string> setUserDetails(NetworkInfo networkInfo, NorleTraUser user)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "setUserDetails", true);
			Helpers.WriteToWebRequest(request, user);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The suspend flag travels as a "True"/"False" path segment, and the user to act on
		/// travels in the body.
		/// </summary>
		public static Dictionary<string, string> SuspendUser(NetworkInfo networkInfo, NorleTraUser user, bool suspend)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SuspendUser/" + suspend.ToString(), true);
			Helpers.WriteToWebRequest(request, user);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static string GetSecurityToken(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetSecurityToken", true);
			return Helpers.RunWebRequest<string>(request);
		}

		/// <summary>
		/// Sends the folder as a single path segment and reads a bool reply. sendEmail defaults to
		/// true and is written through string interpolation, so it appears as "True" or "False".
		/// </summary>
		public static bool BackupDatabase(NetworkInfo networkInfo, string folderPath, bool sendEmail = true)
		{
			// The path is first encoded to Base64 from its UTF-8 bytes, so backslashes, colons and
			// non-ASCII letters never reach the route. Base64 can still produce '+', '/' and '=',
			// so UrlEncode then turns these into %2B, %2F and %3D, which stops a '/' from
			// splitting the segment.
			string encodedPath = WebUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(folderPath)));
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", $"BackupDatabase/{encodedPath}/{sendEmail}", true);
			return Helpers.RunWebRequest<bool>(request);
		}

		/// <summary>
		/// This overload sends the bare "BackupDatabase" route with no folder or email segments.
		/// </summary>
		public static bool BackupDatabase(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", $"BackupDatabase", true);
			return Helpers.RunWebRequest<bool>(request);
		}

		/// <summary>
		/// Uses the no-auth helper, like getStatus, while the backup call itself above uses
		/// CreateWebRequest.
		/// </summary>
		public static bool IsDatabaseBackupRunning(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequestNoAuth(networkInfo, "GET", $"IsDatabaseBackupRunning", true);
			return Helpers.RunWebRequest<bool>(request);
		}
		/// <summary>
		/// Uses the CreateWebRequestNoAuth overload that takes the base URL string. The whole
		/// CRNetworkInfo object is then written as the request body.
		/// </summary>
		public static bool CheckAuthentication(CRNetworkInfo networkInfo, string PartnerID, string DeviceID)
		{
			HttpWebRequest request = Helpers.CreateWebRequestNoAuth(networkInfo.baseUrl, "POST", "CheckAuthentication", true);
			Helpers.WriteToWebRequest(request, networkInfo);

			return Helpers.RunWebRequest<bool>(request);
		}

		/// <summary>
		/// Unlike getStatus, this liveness check goes through the authenticated CreateWebRequest
		/// and reads its reply as a bool.
		/// </summary>
		public static bool isUp(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "isUp", true);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static Dictionary<string, string> SendEmailRequest(NetworkInfo networkInfo, MailRequest emreq)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SendEmailRequest", true);
			Helpers.WriteToWebRequest(request, emreq);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Sends the visitor object as the body. SignVisitorOut below follows the same pattern,
		/// differing only in its route.
		/// </summary>
		public static Dictionary<string, string> SignInVisitor(NetworkInfo networkInfo, ExtendedVisitorDetails user)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SignInVisitor", true);
			Helpers.WriteToWebRequest(request, user);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> SignVisitorOut(NetworkInfo networkInfo, ExtendedVisitorDetails user)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SignVisitorOut", true);
			Helpers.WriteToWebRequest(request, user);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// For example, visitorId "v1" with returnEvents true and returnAnswers true gives the
		/// route GetVisitorDetailsById/v1/True/True.
		/// </summary>
		public static ExtendedVisitorDetails GetVisitorDetailsById(NetworkInfo networkInfo, string visitorId, bool returnEvents, bool returnAnswers)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetVisitorDetailsById/" + EscapePathSegment(visitorId) + "/" + returnEvents.ToString() + "/" + returnAnswers.ToString(), true);
			return Helpers.RunWebRequest<ExtendedVisitorDetails>(request);
		}

		public static NorleTraUser GetUser(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetUser", true);
			return Helpers.RunWebRequest<NorleTraUser>(request);
		}

		/// <summary>
		/// The id is escaped before it is appended, so an id containing '/' still reaches the
		/// service as one segment.
		/// </summary>
		public static NorleTraUser GetUserByID(NetworkInfo networkInfo, string DBSID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetUserByID/" + EscapePathSegment(DBSID), true);
			return Helpers.RunWebRequest<NorleTraUser>(request);
		}

		public static NorleTraUser GetUserByEmail(NetworkInfo networkInfo, string Email)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetUserByEmail/" + EscapePathSegment(Email), true);
			return Helpers.RunWebRequest<NorleTraUser>(request);
		}

		public static bool ResetPassword(NetworkInfo networkInfo, string username, string password, string code)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "ResetPassword/" + EscapePathSegment(username) + "/" + EscapePathSegment(password) + "/" + EscapePathSegment(code), true);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static bool SendPasswordReset(NetworkInfo networkInfo, string username, string key)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SendPasswordReset/" + EscapePathSegment(username) + "/" + EscapePathSegment(key), true);
			return Helpers.RunWebRequest<bool>(request);
		}

		/// <summary>
		/// Sent as a GET carrying username and code as two escaped segments, with the reply read as
		/// a bool.
		/// </summary>
		public static bool CheckPasswordReset(NetworkInfo networkInfo, string username, string code)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "CheckPasswordReset/" + EscapePathSegment(username) + "/" + EscapePathSegment(code), true);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static string GetNewEngineersAccessCode(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetNewEngineersAccessCode", true);
			return Helpers.RunWebRequest<string>(request);
		}

		public static bool CheckCore(NetworkInfo networkInfo, string CoreID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "CheckCore/" + EscapePathSegment(CoreID), true);
			return Helpers.RunWebRequest<bool>(request);
		}

		public static List<string> GetEvacReports(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetEvacReports", true);
			return Helpers.RunWebRequest<List<string>>(request);
		}

		public static string CreateEvacID(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "CreateEvacID", true);
			return Helpers.RunWebRequest<string>(request);
		}

		/// <summary>
		/// The two flags form the route in order, so both false gives GetQuestions/False/False.
		/// </summary>
		public static List<CustomQuestions> GetQuestions(NetworkInfo networkInfo, bool IncludeActiveForVisitors, bool IncludeRetired)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetQuestions/" + IncludeActiveForVisitors.ToString() + "/" + IncludeRetired.ToString(), true);
			return Helpers.RunWebRequest<List<CustomQuestions>>(request);
		}

		/// <summary>
		/// The answer object goes in the body, which must be written before RunWebRequest requests
		/// the response.
		/// </summary>
		public static Dictionary<string, string> AddAnswer(NetworkInfo networkInfo, CustomAnswers bodycontent)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "AddAnswer", true);
			Helpers.WriteToWebRequest(request, bodycontent);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}
		public static string SignVisitorBackIn(NetworkInfo networkInfo, string visitorId, string partnerId, string deviceId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "SignVisitorBackIn/" + EscapePathSegment(visitorId), true);
			return Helpers.RunWebRequest<string>(request);
		}

		public static string CreateNewClub(NetworkInfo networkInfo, CRClubInfo club, string partnerId, string deviceId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "CreateNewClub/" + club.ToString(), true);
			return Helpers.RunWebRequest<string>(request);
		}

		/// <summary>
		/// Three escaped segments in the fixed order visitorId, Location, siteId. A null Location
		/// becomes an empty middle segment, giving a route like SignVisitorInAgain/v1//s1.
		/// </summary>
		public static Dictionary<string, string> SignVisitorInAgain(NetworkInfo networkInfo, string visitorId, string Location, string siteId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "SignVisitorInAgain/" + EscapePathSegment(visitorId) + "/" + EscapePathSegment(Location)+"/"+EscapePathSegment(siteId), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}
		/// <summary>
		/// Comments can hold free text, so escaping it matters here: spaces, '?', '#' and '/' are
		/// percent-encoded and cannot end or split the route.
		/// </summary>
		public static Dictionary<string, string> UpdateComments(NetworkInfo networkInfo, string Guid, string Comments)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "UpdateComments/" + EscapePathSegment(Guid) + "/" + EscapePathSegment(Comments), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> ChangeScanCode(NetworkInfo networkInfo, string UserID, string ScanCode)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "ChangeScanCode/" + EscapePathSegment(UserID) + "/" + EscapePathSegment(ScanCode), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> DeleteVisitor(NetworkInfo networkInfo, string visitorId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "DeleteVisitor/" + EscapePathSegment(visitorId), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> DeleteVisitorActivity(NetworkInfo networkInfo, string visitorId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "DeleteVisitorActivity/" + EscapePathSegment(visitorId), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// GET that converts the reply into one ScanInfo for the given code.
		/// </summary>
		public static ScanInfo IdentifyScanCode(NetworkInfo networkInfo, string ScanCode)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "IdentifyScanCode/" + EscapePathSegment(ScanCode), true);
			return Helpers.RunWebRequest<ScanInfo>(request);
		}

		/// <summary>
		/// Uses the DELETE method with the code in the route and no body.
		/// </summary>
		public static Dictionary<string, string> DeleteScanCode(NetworkInfo networkInfo, string ScanCode)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteScanCode/" + EscapePathSegment(ScanCode), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// The async form of the delete sends a body, the collection of scan ids, with a DELETE
		/// request. It uses the async helpers WriteToWebRequestAsync and GetResultAsync.
		/// </summary>
		public static async Task<bool> DeleteScancodesAsync(NetworkInfo networkInfo, IEnumerable<string> scanIds)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteScancodes", true);
			// The write is awaited before GetResultAsync is called, because the request stream
			// must be finished before the response can be requested.
			await Helpers.WriteToWebRequestAsync(request, scanIds);
			return await Helpers.GetResultAsync<bool>(request);
		}

		public static List<ScanInfo> GetScanCodesByUserID(NetworkInfo networkInfo, string UserId)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetScanCodesByUserID/" + EscapePathSegment(UserId), true);
			return Helpers.RunWebRequest<List<ScanInfo>>(request);
		}

		public static List<ScanInfo> ListAllScanCodes(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ListAllScanCodes", true);
			return Helpers.RunWebRequest<List<ScanInfo>>(request);
		}

		/// <summary>
		/// Hits the same ListAllScanCodes route as the synchronous method above; only the helper
		/// differs (RunWebRequestAsync).
		/// </summary>
		public static async Task<List<ScanInfo>> ListAllScanCodesAsync(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ListAllScanCodes", true);
			return await Helpers.RunWebRequestAsync<List<ScanInfo>>(request);
		}

		public static Dictionary<string, string> GetAllSettings(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetAllSettings", true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> WriteLog(NetworkInfo networkInfo, LogEntry logEntry)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "WriteLog", true);
			Helpers.WriteToWebRequest(request, logEntry);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// Four flags form the route in order: staff, non-staff, disabled, images. For example,
		/// true, false, false, true gives GetBasicDBSDetails/True/False/False/True.
		/// </summary>
		public static List<DBSRecord> GetBasicDBSDetails(NetworkInfo networkInfo, bool IncludeStaff, bool IncludeNonStaff, bool IncludeDisabled, bool IncludeImages)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetBasicDBSDetails/" + IncludeStaff.ToString() + "/" + IncludeNonStaff.ToString() + "/" + IncludeDisabled.ToString() + "/" + IncludeImages.ToString(), true);
			return Helpers.RunWebRequest<List<DBSRecord>>(request);
		}

		public static List<DBSRecord> GetDBSCurrentlySignedIn(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetDBSCurrentlySignedIn", true);
			return Helpers.RunWebRequest<List<DBSRecord>>(request);
		}

		/// <summary>
		/// The async twin of GetDBSCurrentlySignedIn, using the same route.
		/// </summary>
		public static async Task<List<DBSRecord>> GetDBSCurrentlySignedInAsync(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetDBSCurrentlySignedIn", true);
			return await Helpers.RunWebRequestAsync<List<DBSRecord>>(request);
		}

		public static DBSRecord GetBasicDBSRecord(NetworkInfo networkInfo, string DBSID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetBasicDBSRecord/" + EscapePathSegment(DBSID), true);
			return Helpers.RunWebRequest<DBSRecord>(request);
		}

		/// <summary>
		/// Filters by a date only; the time of day in DateLastModified is never sent.
		/// </summary>
		public static List<DBSExtendedRecord> ObtainExtendedDBSRecordsByDateLastModified(NetworkInfo networkInfo, bool IncludeStaff, bool IncludeNonStaff, DateTime DateLastModified)
		{
			// The "yyyy-MM-dd" format drops the hours, minutes and seconds, so any two DateTime
			// values on the same calendar day produce the same segment.
			string DateLastModifiedString = WebUtility.HtmlEncode(DateLastModified.ToString("yyyy-MM-dd"));
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ObtainExtendedDBSRecordsByDateLastModified/" + IncludeStaff.ToString() + "/" + IncludeNonStaff.ToString() + "/" + DateLastModifiedString, true);
			return Helpers.RunWebRequest<List<DBSExtendedRecord>>(request);
		}

		public static List<DBSExtendedRecord> GetExtendedDBSRecords(NetworkInfo networkInfo, bool IncludeStaff, bool IncludeNonStaff, bool IncludeDisabled)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetExtendedDBSRecords/" + IncludeStaff.ToString() + "/" + IncludeNonStaff.ToString() + "/" + IncludeDisabled.ToString(), true);
			return Helpers.RunWebRequest<List<DBSExtendedRecord>>(request);
		}

		/// <summary>
		/// Identical to GetExtendedDBSRecords except for the "Img" route name.
		/// </summary>
		public static List<DBSExtendedRecord> GetExtendedDBSRecordsImg(NetworkInfo networkInfo, bool IncludeStaff, bool IncludeNonStaff, bool IncludeDisabled)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetExtendedDBSRecordsImg/" + IncludeStaff.ToString() + "/" + IncludeNonStaff.ToString() + "/" + IncludeDisabled.ToString(), true);
			return Helpers.RunWebRequest<List<DBSExtendedRecord>>(request);
		}

		/// <summary>
		/// The fingerprint object is sent as the body and the reply is read as a string dictionary.
		/// </summary>
		public static Dictionary<string, string> AddFingerPrint(NetworkInfo networkInfo, FingerPrintInfo FP)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "AddFingerPrint", true);
			Helpers.WriteToWebRequest(request, FP);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static Dictionary<string, string> DeleteFingerPrint(NetworkInfo networkInfo, string UserID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteFingerPrint/" + EscapePathSegment(UserID), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static List<FingerPrintInfo> ListFingerprints(NetworkInfo networkInfo, string UserID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ListFingerprints/" + EscapePathSegment(UserID), true);
			return Helpers.RunWebRequest<List<FingerPrintInfo>>(request);
		}

		/// <summary>
		/// The fingerprint data string itself is passed to WriteToWebRequest as the body, not
		/// placed in the route. This keeps what could be a long value out of the URL.
		/// </summary>
		public static FingerPrintResponse IdentifyUserBasedOnFingerPrint(NetworkInfo networkInfo, string FPData)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "IdentifyUserBasedOnFingerPrint", true);
			Helpers.WriteToWebRequest(request, FPData);

			return Helpers.RunWebRequest<FingerPrintResponse>(request);
		}

		/// <summary>
		/// The DBSChecks object is sent as the body before the reply is read.
		/// </summary>
		public static Dictionary<string, string> AddDBSCheck(NetworkInfo networkInfo, DBSChecks ExtendedRecord)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "AddDBSCheck", true);
			Helpers.WriteToWebRequest(request, ExtendedRecord);


			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}
		public static Dictionary<string, string> AddCheck(NetworkInfo networkInfo, Check Check)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "POST", "AddCheck", true);
			Helpers.WriteToWebRequest(request, Check);

			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		/// <summary>
		/// A DELETE with the check id as its only escaped segment.
		/// </summary>
		public static Dictionary<string, string> DeleteCheck(NetworkInfo networkInfo, string CheckID)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteCheck/" + EscapePathSegment(CheckID), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

		public static List<Check> ListChecks(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "ListChecks", true);
			return Helpers.RunWebRequest<List<Check>>(request);
		}

		public static List<DBSChecks> GetDbsChecks(NetworkInfo networkInfo)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "GET", "GetDbsChecks", true);
			return Helpers.RunWebRequest<List<DBSChecks>>(request);
		}

		/// <summary>
		/// The field name is escaped as one segment, so names containing spaces or '/' are still
		/// sent as a single value.
		/// </summary>
		public static Dictionary<string, string> DeleteADMapping(NetworkInfo networkInfo, string ADFieldName)
		{
			HttpWebRequest request = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteADMapping/" + EscapePathSegment(ADFieldName), true);
			return Helpers.RunWebRequest<Dictionary<string, string>>(request);
		}

	}

}
