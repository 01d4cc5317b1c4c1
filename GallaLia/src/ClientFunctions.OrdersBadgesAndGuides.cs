/*
 * Static wrappers over a remote JSON web service, one endpoint per method, grouped under section
 * comments. Most methods repeat one sequence: install ValidateServerCertificate as the certificate
 * callback, build an HttpWebRequest from networkInfo.baseUrl plus the endpoint name and any path
 * argument, attach the four credential headers and the proxy from Helpers.ConfigureProxy, and
 * write a JSON body for POSTs. They then read the whole reply and deserialize it with Json.NET
 * into the return type. GetDMMealTypes and IsNorletraOne instead hand the work to
 * Helpers.CreateWebRequest and Helpers.RunWebRequest. In the inline methods GetResponse throws a
 * WebException for a non-success status, and nothing here catches it.
 */
using SelvoNia;
using SelvoNia.Structures;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;

namespace GallaLia
{
	public sealed partial class ClientFunctions
	{
		//External stuff
		public static List<ExternalMark> GetExternalMarksByDate(NetworkInfo networkInfo, DateTime MarkDate)
		{
			// ServicePointManager is static, so this assignment replaces the callback for every
			// later HTTPS request in the process, not just this one. It runs before the request is
			// created, so it is in place when the connection is opened.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// The invariant culture keeps the layout fixed whatever the machine's locale, with a
			// 24-hour clock and three-digit milliseconds. For example, a time of 14:07:09.25
			// renders its time part as "14:07:09.250". HtmlEncode leaves '-', ':', '.' and the
			// space unchanged, so they reach the path as they are.
			string webDateString = WebUtility.HtmlEncode(MarkDate.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));

			// The URL is plain concatenation, so baseUrl must end with '/'. Without it, the
			// endpoint name fuses onto the last segment of the base path.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetExternalMarksByDate/" + webDateString);
			request.Method = "GET";
			// The credentials travel as request headers. They must be added before the request
			// stream or response is requested, because headers cannot be changed once the request
			// has started.
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			// The proxy is chosen per call from networkInfo. It is set last, but still before the
			// connection opens in GetResponse.
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			// GetResponse sends the request and blocks until the reply arrives. Disposing the
			// reader closes the response stream, which releases the connection.
			using (var sr = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = sr.ReadToEnd();
				// A body of null yields a null list. Text that is not valid JSON for this type
				// makes Json.NET throw.
				return JsonConvert.DeserializeObject<List<ExternalMark>>(result);
			}
		}

		//ADMT stuff
		public static List<DMMealType> GetDMMealTypes(NetworkInfo networkInfo)
		{
			// The request is built and run by the shared helpers rather than inline, and this
			// method does not set the certificate callback itself.
			return Helpers.RunWebRequest<List<DMMealType>>(Helpers.CreateWebRequest(networkInfo, "GET", "GetDMMealTypes", true));
		}

		/// <summary>
		/// Posts the order as a JSON body and returns the server's reply as string pairs.
		/// </summary>
		public static Dictionary<string, string> AddOrder(NetworkInfo networkInfo, Order Ord)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddOrder");
			// The content type tells the server that the body written below is JSON.
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			// GetRequestStream opens the connection and starts the request. From here on, headers
			// and proxy are fixed.
			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Default Json.NET settings are used, so every public property of the order is
				// sent, including nulls.
				string json = JsonConvert.SerializeObject(Ord);
				streamWriter.Write(json);
				streamWriter.Flush();
				// Closing the writer closes the request stream and completes the body. This must
				// happen before GetResponse, and the later Dispose from the using block is a
				// harmless second close.
				streamWriter.Close();

				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					// Number and boolean values in the reply are read into their text form. A
					// nested object or array value cannot become a string and makes
					// deserialization throw.
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
				}
			}
		}

		/// <summary>
		/// A DELETE that writes no body. The response is fetched directly, without opening a
		/// request stream.
		/// </summary>
		public static Dictionary<string, string> DeleteOrder(NetworkInfo networkInfo, string OrderID)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// The ID is appended unescaped. A null OrderID concatenates as empty, so the path ends
			// in "DeleteOrder/".
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteOrder/" + OrderID);
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
			}
		}

		/// <summary>
		/// A GET with no filter. Whatever orders the server returns are deserialized into one list.
		/// </summary>
		public static List<Order> GetOrders(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetOrders");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<List<Order>>(result);
			}
		}

		//BMT Stuff
		public static Dictionary<string, string> AddBadgeOrder(NetworkInfo networkInfo, BadgeOrder BO)
		{
			// Same POST pattern as AddOrder, but the body is the serialized BadgeOrder.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddBadgeOrder");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Every public property of the badge order is serialized, nulls included.
				string json = JsonConvert.SerializeObject(BO);
				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();

				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
				}
			}
		}

		public static Dictionary<string, string> DeleteBadgeOrder(NetworkInfo networkInfo, string OrderID)
		{
			// A DELETE with the order ID in the path and no request body.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// OrderID is placed in the path as given. A '/' in it would add another route segment.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteBadgeOrder/" + OrderID);
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
			}
		}

		public static List<BadgeOrder> GetBadgeOrders(NetworkInfo networkInfo, string badgetype)
		{
			// The badge type is the only filter, and it is sent as a path segment rather than a
			// query string.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// A null or empty badgetype leaves the path ending in "GetBadgeOrders/".
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetBadgeOrders/" + badgetype);
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<List<BadgeOrder>>(result);
			}
		}


		public static Dictionary<string, string> AddSavedBadgeOrder(NetworkInfo networkInfo, SavedBadgeOrder Ord)
		{
			// Posts a SavedBadgeOrder with the same write, close, then read order as the other add
			// calls.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddSavedBadgeOrder");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				string json = JsonConvert.SerializeObject(Ord);
				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();

				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
				}
			}
		}

		public static Dictionary<string, string> DeleteSavedBadgeOrder(NetworkInfo networkInfo, string OrderID)
		{
			// Deletes a saved badge order by ID. Only the path and headers are sent.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "DeleteSavedBadgeOrder/" + OrderID);
			request.ContentType = "application/json";
			request.Method = "DELETE";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
			}
		}

		public static List<SavedBadgeOrder> GetSavedBadgeOrders(NetworkInfo networkInfo)
		{
			// Returns the saved badge orders themselves. GetSavedBadgeOrder below fetches the
			// badge orders held in one of them.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetSavedBadgeOrders");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<List<SavedBadgeOrder>>(result);
			}
		}

		//Trust stuff
		public static DBSRecord GetPersonnelRecordForTrust(NetworkInfo networkInfo, string ID)
		{
			// Returns a single record, not a list. A reply body of null gives a null DBSRecord.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// ID goes into the path unescaped.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetPersonnelRecordForTrust/" + ID);
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<DBSRecord>(result);
			}
		}

		//License
		public static bool IsNorletraOne(NetworkInfo networkInfo)
		{
			// The reply is deserialized into a bool. That is a value type, so a successful call
			// cannot hand back null here.
			return Helpers.RunWebRequest<bool>(Helpers.CreateWebRequest(networkInfo, "GET", "IsNorletraOne", true));
		}

		public static Dictionary<string, string> ForceMISStaff(NetworkInfo networkInfo)
		{
			// A GET whose reply is read as string pairs. The path carries no argument, so the
			// server decides what the call acts on.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ForceMISStaff");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
			}
		}

		public static Dictionary<string, string> ForceMISPupils(NetworkInfo networkInfo)
		{
			// Same shape as ForceMISStaff, with only the endpoint name changed.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ForceMISPupils");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
			}
		}

		public static DateTime GetLastTrustUpdate(NetworkInfo networkInfo)
		{
			// The reply must be a JSON date string. Json.NET sets the DateTime Kind from any
			// offset or 'Z' in the text. A body of null cannot become a DateTime and throws.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetLastTrustUpdate");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<DateTime>(result);
			}
		}

		/// <summary>
		/// Returns List&lt;BadgeOrder&gt;, not SavedBadgeOrder. The saved order is named in the
		/// path, and the POST carries no data of its own.
		/// </summary>
		public static List<BadgeOrder> GetSavedBadgeOrder(NetworkInfo networkInfo, string SavedOrder)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// SavedOrder is appended unescaped.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetSavedBadgeOrder/" + SavedOrder);
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// The stream is opened and closed with nothing written, so the POST carries an
				// empty body before the response is requested.
				streamWriter.Close();
				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<List<BadgeOrder>>(result);
				}
			}
		}

		public static List<BadgeOrder> NewDBSBadgeOrder(NetworkInfo networkInfo)
		{
			// A GET with no arguments that returns a list of badge orders built by the server.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "NewDBSBadgeOrder");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<List<BadgeOrder>>(result);
			}
		}

		//InvGuide
		public static List<Guide> GetGuideList(NetworkInfo networkInfo)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// Lists guides as typed Guide objects. GetGuide returns a single guide's content as a
			// string.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetGuideList");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				return JsonConvert.DeserializeObject<List<Guide>>(result);
			}
		}

		public static string GetGuide(NetworkInfo networkInfo, string GuideID)
		{
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// GuideID goes into the path. As with GetSavedBadgeOrder, the POST body is left empty.
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetGuide/" + GuideID);
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Closed without writing, so the request body is empty.
				streamWriter.Close();
				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					// The body must be a JSON string literal. Json.NET removes the quotes and
					// unescapes it, so a body of "a\nb" becomes "a", a newline and "b". Unquoted
					// text throws.
					return JsonConvert.DeserializeObject<string>(result);

				}
			}
		}

		//TransTool
		public static List<string> GetUniquePhrases(NetworkInfo networkInfo)
		{
			// A GET with no arguments whose reply is a JSON array of strings.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetUniquePhrases");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				// A body of [] gives an empty list, and a body of null gives null.
				return JsonConvert.DeserializeObject<List<string>>(result);
			}
		}

		public static List<TranslatedPhrase> GetFullTranslation(NetworkInfo networkInfo, string LangID)
		{
			// LangID selects the language through the path, and the POST body is left empty.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			// LangID is appended unescaped, so a null gives "GetFullTranslation/".
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetFullTranslation/" + LangID);
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Nothing is written. Closing here completes the empty request before the response
				// is read.
				streamWriter.Close();
				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<List<TranslatedPhrase>>(result);

				}
			}
		}

		public static Dictionary<string, string> UpdateTranslation(NetworkInfo networkInfo, TranslatedPhrase Trans)
		{
			// Posts one TranslatedPhrase per call, so updating many phrases takes one round trip
			// each.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "UpdateTranslation");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// The phrase is serialized whole with default settings and sent as the body.
				string json = JsonConvert.SerializeObject(Trans);
				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();

				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
				}
			}
		}

		//HUDMessages
		public static Dictionary<string, string> AddHUDMessage(NetworkInfo networkInfo, HUDMessage Msg)
		{
			// Posts a HUDMessage and returns the reply as string pairs.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddHUDMessage");
			request.ContentType = "application/json";
			request.Method = "POST";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var streamWriter = new StreamWriter(request.GetRequestStream()))
			{
				// Every public property of the message is serialized, nulls included.
				string json = JsonConvert.SerializeObject(Msg);
				streamWriter.Write(json);
				streamWriter.Flush();
				streamWriter.Close();

				using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
				{
					var result = SR.ReadToEnd();
					return JsonConvert.DeserializeObject<Dictionary<string, string>>(result);
				}
			}
		}

		public static List<HUDMessage> CheckNewHUDMessages(NetworkInfo networkInfo)
		{
			// No timestamp or ID is sent, so which messages count as new is decided on the server.
			ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate;

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "CheckNewHUDMessages");
			request.Method = "GET";
			request.Headers.Add("Username", networkInfo.userName);
			request.Headers.Add("Password", networkInfo.userPassword);
			request.Headers.Add("PartnerId", networkInfo.partnerId);
			request.Headers.Add("SecurityToken", networkInfo.securityToken);
			request.Proxy = Helpers.ConfigureProxy(networkInfo);

			using (var SR = new StreamReader(request.GetResponse().GetResponseStream()))
			{
				var result = SR.ReadToEnd();
				// The reply is deserialized as a list of HUDMessage. A body of [] gives an empty
				// list rather than null.
				return JsonConvert.DeserializeObject<List<HUDMessage>>(result);
			}
		}
	}

}
