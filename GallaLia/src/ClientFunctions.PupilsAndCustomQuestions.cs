/*
 * Wraps endpoints of a remote HTTP service for pupils, pupil events, images, custom questions and
 * reasons as static methods. Each method sends one request built from networkInfo.baseUrl plus an
 * endpoint name and returns the JSON reply deserialized into a typed value. Some methods compose
 * Helpers.CreateWebRequest, Helpers.WriteToWebRequest and Helpers.RunWebRequest. The rest build an
 * HttpWebRequest inline: they set the certificate callback, the four credential headers from
 * networkInfo and the proxy, then read the body themselves. Arguments become path segments, and
 * any body is the argument serialized with Json.NET.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using Newtonsoft.Json;
using SelvoNia.Structures;
using System.Net.Security;
using System.Threading.Tasks;

namespace GallaLia
{
	public sealed partial class ClientFunctions
	{
		//Functions
		#region GetPupilList
		//Doesn't change remote database records
		public static List<PupilRecord> GetPupilList(NetworkInfo networkInfo, bool IncludeDisabled)
		{

			// The three helpers run inside out: build the GET, send it, then deserialize the reply
			// into the pupil list. The flag is rendered with bool.ToString, so GetPupilList(info,
			// false) requests the path GetPupilList/False and GetPupilList(info, true) requests
			// GetPupilList/True.
			return Helpers.RunWebRequest<List<PupilRecord>>(Helpers.CreateWebRequest(networkInfo, "GET", "GetPupilList/" + IncludeDisabled.ToString(), true));

		}
		#endregion
		#region ChangePupil
		/// <summary>
		/// Posts the whole pupil record as the JSON body to ChangePupil and returns the reply as a
		/// string-to-string map. A non-success HTTP status surfaces as a WebException thrown from
		/// GetResponse, not as an entry in the returned map.
		/// </summary>
		public static Dictionary<string, string> ChangePupil(NetworkInfo networkInfo, PupilRecord pupil)
		{
			// ServicePointManager holds this callback for the whole process, so assigning it here
			// also governs certificate checks for later HTTPS connections opened anywhere in the
			// process. It is set before the request is created so that this call's connection is
			// checked by it.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ChangePupil");
			request.ContentType = "application/json";
			request.Method = "POST";
			// The four identity values are read from networkInfo on every call and nothing is kept
			// between calls, so edits to networkInfo apply to the next request.
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			// The proxy has to be assigned before GetRequestStream starts the connection; changing
			// it after the request has started throws InvalidOperationException.
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			// Opening the request stream begins sending, so method, content type, headers and
			// proxy must all be final by this point.
			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				string json = JsonConvert.SerializeObject(pupil);

				streamWriter.Write(json);
				streamWriter.Flush();
				// Closing the writer also closes the request stream, which marks the body as
				// complete. GetResponse is only called after that, and the using block's later
				// Dispose has nothing left to do.
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					// The reply is expected to be a flat JSON object. A body that is the JSON
					// literal null gives a null map rather than an empty one.
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region UpdateAutocodeByPupilId
		public static Dictionary<string, string> UpdateAutocodeByPupilId(NetworkInfo networkInfo, IEnumerable<AutocodeUpdate> pupils)
		{
			// The pupils sequence goes unchanged to WriteToWebRequest as the payload.
			// RunWebRequest turns the reply into the same string map the inline POST methods
			// return.
			return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "UpdateAutocodeByPupilId", true), pupils));
		}
		#endregion
		#region DisablePupil
		/// <summary>
		/// The id only travels in the path and is appended without escaping, so a '/' in PupilID
		/// would add a path segment and a '?' would start a query string.
		/// </summary>
		public static Dictionary<string, string> DisablePupil(NetworkInfo networkInfo, string PupilID)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DisablePupil/" + PupilID);
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// The stream is opened and closed with nothing written, so this POST goes with an
				// empty body. The reply is then read the same way as in the POST methods that do
				// send a payload.
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region GetPupilImage
		//Web request, doesn't change remote database
		public static string GetPupilImage(NetworkInfo networkInfo, string Id)
		{
			// No ContentType is set and no request stream is opened, because this GET carries no
			// body; the response is requested straight after the headers and proxy.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetPupilImage/" + Id);
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				// The reply is a JSON string literal, so deserializing as string strips the
				// surrounding quotes and unescapes the content. A reply of null returns null.
				return JsonConvert.DeserializeObject<string>(response);
			}
		}
		#endregion
		#region GetPupilCovert
		/// <summary>
		/// Same request shape as GetPupilImage, keyed by an event id instead of a pupil id. It
		/// returns the reply's JSON string value.
		/// </summary>
		public static string GetPupilCovert(NetworkInfo networkInfo, string EventId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetPupilCovert/" + EventId);
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<string>(response);
			}
		}
		#endregion
		#region GetDBSCovert
		/// <summary>
		/// Differs from GetPupilCovert only in the endpoint name; EventId is appended to the path
		/// as given.
		/// </summary>
		public static string GetDBSCovert(NetworkInfo networkInfo, string EventId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetDBSCovert/" + EventId);
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<string>(response);
			}
		}
		#endregion
		#region GetUniqueChecks
		/// <summary>
		/// Takes no arguments beyond the connection details. The reply must be a JSON array of
		/// strings; an empty array gives an empty list, not null.
		/// </summary>
		public static List<string> GetUniqueChecks(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetUniqueChecks");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<List<string>>(response);
			}
		}
		#endregion
		#region GetUniqueCustomFields
		/// <summary>
		/// Same flow and parsing as GetUniqueChecks, sent to the GetUniqueCustomFields endpoint.
		/// </summary>
		public static List<string> GetUniqueCustomFields(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetUniqueCustomFields");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<List<string>>(response);
			}
		}
		#endregion
		#region ReplacePupilImage
		/// <summary>
		/// The pupil id goes in the path while the image string is the body.
		/// </summary>
		public static Dictionary<string, string> ReplacePupilImage(NetworkInfo networkInfo, string PupilID, string PupilImage)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ReplacePupilImage/" + PupilID);
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Serializing a plain string makes the body a quoted JSON string. For example, a
				// PupilImage of abc is sent as "abc", with any inner quotes and backslashes
				// escaped.
				string json = JsonConvert.SerializeObject(PupilImage);

				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region AddPupilEvent
		public static Dictionary<string, string> AddPupilEvent(NetworkInfo networkInfo, PupilEvent PupilEvent)
		{
			// Sends one event through the helper pipeline; AddPupilEvents below is the list form,
			// sent to a separate endpoint.
			return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddPupilEvent", true), PupilEvent));
		}
		#endregion
		#region AddPupilEvents
		public static Dictionary<string, string> AddPupilEvents(NetworkInfo networkInfo, List<PupilEvent> PupilEvent)
		{
			// The list is passed as the payload whatever its length. An empty list is not checked
			// for here and still leads to a request.
			return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", "AddPupilEvents", true), PupilEvent));
		}
		#endregion
		#region UpdatePupilEvents
		/// <summary>
		/// Updates many PupilEvent records already exisitng in the remote database based on the contents of PupilEvent 
		/// </summary>
		public static Dictionary<string, string> UpdatePupilEvents(NetworkInfo networkInfo, List<PupilEvent> PupilEvent)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UpdatePupilEvents");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// The whole list becomes one JSON array, so all events go in a single request. The
				// single returned map is the only result for the batch.
				string json = JsonConvert.SerializeObject(PupilEvent);

				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region AddPupilLastActivityInformation
		/// <summary>
		/// Adds a group of PupilRecords to the remote database. If the PupilRecord already exisits, it is updated
		/// </summary>
		public static Dictionary<string, string> AddPupilLastActivityInformation(NetworkInfo networkInfo, List<PupilRecord> PupilRecord)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddPupilLastActivityInformation");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// As in UpdatePupilEvents, the list becomes a single JSON array body. Nothing on
				// this side checks whether a record already exists; the add-or-update choice is
				// left to the endpoint.
				string json = JsonConvert.SerializeObject(PupilRecord);

				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region DeletePupil
		/// <summary>
		/// Uses the HTTP DELETE verb with the id appended to the path unescaped. A request stream
		/// is still opened and closed empty before the response is read.
		/// </summary>
		public static Dictionary<string, string> DeletePupil(NetworkInfo networkInfo, string PupilId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeletePupil/" + PupilId);
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region DeleteAllPupils
		/// <summary>
		/// No id or filter is sent. Only the endpoint name and the credential headers identify what
		/// the request removes.
		/// </summary>
		public static Dictionary<string, string> DeleteAllPupils(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteAllPupils");
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region CheckPupilEventStatus
		public static Dictionary<string, string> CheckPupilEventStatus(NetworkInfo networkInfo, string PupilId)
		{
			// Uses POST through the helpers but, unlike the other helper POSTs, skips
			// WriteToWebRequest, so no payload is attached; the pupil id rides in the path.
			return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "POST", "CheckPupilEventStatus/" + PupilId, true));
		}
		#endregion
		#region AddCustomQuestion
		public static Dictionary<string, string> AddCustomQuestion(NetworkInfo networkInfo, CustomQuestions Question)
		{

			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddCustomQuestion");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// The question object is serialized as the JSON body, and the reply map comes back
				// the same way as for the other add methods.
				string json = JsonConvert.SerializeObject(Question);

				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region DeleteCustomQuestion
		public static Dictionary<string, string> DeleteCustomQuestion(NetworkInfo networkInfo, int QuestionId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			// The integer id is turned into decimal text for the path, so a QuestionId of 42
			// targets DeleteCustomQuestion/42.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteCustomQuestion/" + QuestionId.ToString());
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region GetCustomQuestion
		public static CustomQuestions GetCustomQuestion(NetworkInfo networkInfo, int QuestionId)
		{
			// Fetches one question by its integer id through the helper pipeline. The id is placed
			// in the path the same way as in DeleteCustomQuestion.
			return Helpers.RunWebRequest<CustomQuestions>(Helpers.CreateWebRequest(networkInfo, "GET", "GetCustomQuestion/" + QuestionId.ToString(), true));
		}
		#endregion
		#region IsCustomQuestionUsedInEvents
		/// <summary>
		/// The reply must be a bare JSON true or false; the answer is computed entirely by the
		/// endpoint.
		/// </summary>
		public static bool IsCustomQuestionUsedInEvents(NetworkInfo networkInfo, int QuestionId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "IsCustomQuestionUsedInEvents/" + QuestionId.ToString());
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<bool>(response);
			}
		}
		#endregion
		#region HasQuestionBeenUsed
		/// <summary>
		/// Same request and parsing as IsCustomQuestionUsedInEvents, sent to the
		/// HasQuestionBeenUsed endpoint instead.
		/// </summary>
		public static bool HasQuestionBeenUsed(NetworkInfo networkInfo, int QuestionId)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "HasQuestionBeenUsed/" + QuestionId.ToString());
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<bool>(response);
			}
		}
		#endregion
		#region LastPupilTableUpdate
		/// <summary>
		/// Checks the remote database for when the last pupil record was added or modifid, and returns the timestamp
		/// </summary>
		public static DateTime LastPupilTableUpdate(NetworkInfo networkInfo)
		{
			return Helpers.RunWebRequest<DateTime>(Helpers.CreateWebRequest(networkInfo, "GET", "LastPupilTableUpdate", true));
		}
		#endregion
		#region CurrentDateTime
		public static DateTime CurrentDateTime(NetworkInfo networkInfo)
		{
			// Returns whatever DateTime the CurrentDateTime endpoint reports, deserialized by
			// RunWebRequest, rather than reading the local clock.
			return Helpers.RunWebRequest<DateTime>(Helpers.CreateWebRequest(networkInfo, "GET", "CurrentDateTime", true));
		}

		public static async Task<DateTime> CurrentDataTimeAsync(NetworkInfo networkInfo)
		{
			// CreateWebRequest runs synchronously before the first await, and only
			// RunWebRequestAsync's work is awaited. No ConfigureAwait is used, so the continuation
			// resumes on the caller's captured context if there is one.
			return await Helpers.RunWebRequestAsync<DateTime>(Helpers.CreateWebRequest(networkInfo, "GET", "CurrentDateTime", true));
		}
		#endregion
		#region LastDBSTableUpdate
		/// <summary>
		/// Same kind of timestamp query as LastPupilTableUpdate, but built inline and parsed with
		/// JsonConvert directly, so the body must be a JSON date value.
		/// </summary>
		public static DateTime LastDBSTableUpdate(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "LastDBSTableUpdate");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<DateTime>(response);
			}
		}
		#endregion
		#region AddReason
		/// <summary>
		/// Inside this method the name Reason refers to the parameter, not the type, so the
		/// argument is what gets serialized as the body.
		/// </summary>
		public static Dictionary<string, string> AddReason(NetworkInfo networkInfo, Reason Reason)
		{

			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddReason");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (StreamWriter streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				string json = JsonConvert.SerializeObject(Reason);

				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();
				var httpResponse = (HttpWebResponse)request.GetResponse();
				using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
				{
					string response = streamReader.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(response);
				}
			}
		}
		#endregion
		#region GetPupilsWithEvents
		public static List<PupilWithEvents> GetPupilsWithEvents(NetworkInfo networkInfo, DateTime StartDate, DateTime EndDate, bool IncludeDisabledPupils, bool IncludeImages)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;
			// HTML encoding leaves a yyyy-MM-dd string unchanged, because it holds only digits and
			// hyphens. The path segment is therefore the plain date.
			string start = WebUtility.HtmlEncode(StartDate.ToString("yyyy-MM-dd"));
			string end = WebUtility.HtmlEncode(EndDate.ToString("yyyy-MM-dd"));
			// The segments are start, end and the two flags as True or False. A call that includes
			// disabled pupils but no images therefore ends in /True/False.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetPupilsWithEvents/" + start + "/" + end + "/" + IncludeDisabledPupils.ToString() + "/" + IncludeImages.ToString());
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);

			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			var httpResponse = (HttpWebResponse)request.GetResponse();
			using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
			{
				string response = streamReader.ReadToEnd();
				return JsonConvert.DeserializeObject<List<PupilWithEvents>>(response);
			}
		}
		#endregion
		#region GetPupilEvents
		public static List<PupilEvent> GetPupilEvents(NetworkInfo networkInfo, DateTime StartDate, DateTime EndDate, string PupilId, bool IncludeImages)
		{
			string start = WebUtility.HtmlEncode(StartDate.ToString("yyyy-MM-dd"));
			string end = WebUtility.HtmlEncode(EndDate.ToString("yyyy-MM-dd"));
			// Interpolating a bool writes True or False, matching the ToString form used in the
			// other paths. PupilId sits between the dates and the image flag and is not escaped.
			string options = $"GetPupilEvents/{start}/{end}/{PupilId}/{IncludeImages}";
			return Helpers.RunWebRequest<List<PupilEvent>>(Helpers.CreateWebRequest(networkInfo, "GET", options, true));
		}
		#endregion
		#region GetAllPupilEventsPaginated
		public static List<PupilEvent> GetAllPupilEventsPaginated(NetworkInfo networkInfo, DateTime StartDate, DateTime EndDate, bool IncludeImages, int PageNumber, int RowsPerPage)
		{
			string start = WebUtility.HtmlEncode(StartDate.ToString("yyyy-MM-dd"));
			string end = WebUtility.HtmlEncode(EndDate.ToString("yyyy-MM-dd"));
			// With images included, PageNumber 3 and RowsPerPage 25, the path ends in /True/3/25.
			// The numbers are not range-checked here, so zero or negative values reach the
			// endpoint as given.
			string options = $"GetAllPupilEventsPaginated/{start}/{end}/{IncludeImages}/{PageNumber}/{RowsPerPage}";
			return Helpers.RunWebRequest<List<PupilEvent>>(Helpers.CreateWebRequest(networkInfo, "GET", options, true));
		}
		#endregion
		#region LastPupilGroupEvent
		/// <summary>
		/// Returns the latest pupilEvent storen in the remote database that has the report name 'NorletraGroupEvent'
		/// </summary>
		public static PupilEvent LastPupilGroupEvent(NetworkInfo networkInfo, string PupilId)
		{
			// The pupil id is the only argument and is placed at the end of the path unescaped.
			return Helpers.RunWebRequest<PupilEvent>(Helpers.CreateWebRequest(networkInfo, "GET", "LastPupilGroupEvent/" + PupilId, true));
		}
		#endregion
	}
}
