/*
 * Builds HttpWebRequest objects for a JSON web API, sends them, and turns the replies into typed
 * objects, strings or status codes. A caller first picks a Create method. It joins the base URL
 * and the path and sets the method, the JSON content type and the proxy, and the NetworkInfo
 * overload also adds credential headers. If the request has a body, WriteToWebRequest or its async
 * form must run before any Run or GetResult method, because those methods read the response. The
 * GetResult pair map 401 and 500 replies to typed exceptions, while the Run and WebRequestResult
 * methods let a WebException pass unchanged.
 */
using GallaLia.Exceptions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace GallaLia
{
	public sealed class Helpers
	{
		private const string _appJson = "application/json";
		private static readonly HashSet<string> remoteHosts = new HashSet<string>
		{
			"central-hub.example",
			"203.0.113.10"
		};

		/// <summary>
		/// Returns null when there is no proxyInfo or when its address is null, and a request whose
		/// Proxy is null connects directly. Credentials are built only when a proxy user name is
		/// set, and the port is used as given.
		/// </summary>
		public static WebProxy ConfigureProxy(NetworkInfo networkInfo)
		{
			if (networkInfo.proxyInfo != null && networkInfo.proxyInfo.address != null)
			{
				var proxy = new WebProxy(networkInfo.proxyInfo.address, networkInfo.proxyInfo.portNumber);

				if (networkInfo.proxyInfo.userName != null)
				{
					proxy.Credentials = new NetworkCredential(networkInfo.proxyInfo.userName, networkInfo.proxyInfo.userPassword);
					proxy.UseDefaultCredentials = false;
				}

				return proxy;
			}
			else
				return null;
		}

		/// <summary>
		/// Shorthand for the four-argument overload with acceptAllCerts set to false.
		/// </summary>
		internal static HttpWebRequest CreateWebRequest(NetworkInfo networkInfo, string method, string urlPath)
		{
			return CreateWebRequest(networkInfo, method, urlPath, false);
		}

		internal static HttpWebRequest CreateWebRequest(NetworkInfo networkInfo, string method, string urlPath, bool acceptAllCerts)
		{
			var httpWebRequest = WebRequest.CreateHttp(networkInfo.baseUrl + urlPath);

			httpWebRequest.Method = method;

			httpWebRequest.ContentType = _appJson;

			httpWebRequest.Headers.Add("Username", networkInfo.userName);

			httpWebRequest.Headers.Add("Password", networkInfo.userPassword);

			httpWebRequest.Headers.Add("PartnerId", networkInfo.partnerId);

			httpWebRequest.Headers.Add("SecurityToken", networkInfo.securityToken);

			httpWebRequest.Proxy = ConfigureProxy(networkInfo);

			// A zero length marks the request as having no body, and WriteToWebRequest replaces it
			// with the real byte count when a body is sent.
			httpWebRequest.ContentLength = 0;

			if (acceptAllCerts && Uri.TryCreate(networkInfo.baseUrl, UriKind.RelativeOrAbsolute, out Uri destinationUri) && !remoteHosts.Contains(destinationUri.Host))
			{
				httpWebRequest.ServerCertificateValidationCallback += delegate { return true; };
			}

			return httpWebRequest;
		}

		internal static HttpWebRequest CreateWebRequestNoAuth(NetworkInfo networkInfo, string method, string urlPath)
		{
			return CreateWebRequestNoAuth(networkInfo, method, urlPath, false);
		}

		/// <summary>
		/// Works like CreateWebRequest but adds no credential headers and does not preset
		/// ContentLength.
		/// </summary>
		internal static HttpWebRequest CreateWebRequestNoAuth(NetworkInfo networkInfo, string method, string urlPath, bool acceptAllCerts)
		{
			var httpWebRequest = WebRequest.CreateHttp(networkInfo.baseUrl + urlPath);

			httpWebRequest.Method = method;

			httpWebRequest.ContentType = _appJson;

			httpWebRequest.Proxy = ConfigureProxy(networkInfo);

			if (acceptAllCerts && Uri.TryCreate(networkInfo.baseUrl, UriKind.RelativeOrAbsolute, out Uri destinationUri) && !remoteHosts.Contains(destinationUri.Host))
			{
				httpWebRequest.ServerCertificateValidationCallback += delegate { return true; };
			}

			return httpWebRequest;
		}

		internal static HttpWebRequest CreateWebRequestNoAuth(string baseUrl, string method, string urlPath)
		{
			return CreateWebRequestNoAuth(baseUrl, method, urlPath, false);
		}

		/// <summary>
		/// Takes a bare base URL instead of NetworkInfo, so no proxy is assigned and the request
		/// keeps the default system proxy.
		/// </summary>
		internal static HttpWebRequest CreateWebRequestNoAuth(string baseUrl, string method, string urlPath, bool acceptAllCerts)
		{
			var httpWebRequest = WebRequest.CreateHttp(baseUrl + urlPath);

			httpWebRequest.Method = method;

			httpWebRequest.ContentType = _appJson;

			if (acceptAllCerts && Uri.TryCreate(baseUrl, UriKind.RelativeOrAbsolute, out Uri destinationUri) && !remoteHosts.Contains(destinationUri.Host))
			{
				httpWebRequest.ServerCertificateValidationCallback += delegate { return true; };
			}

			return httpWebRequest;
		}

		/// <summary>
		/// Returns only the status code and disposes of the response. HttpWebRequest throws
		/// WebException for error statuses, so error codes reach the caller as that exception, not
		/// as a return value.
		/// </summary>
		internal static HttpStatusCode RunWebRequest(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = httpWebRequest.GetResponse() as HttpWebResponse)
			{
				return webResponse.StatusCode;
			}
		}

		internal async static Task<HttpStatusCode> RunWebRequestAsync(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = await httpWebRequest.GetResponseAsync() as HttpWebResponse)
			{
				return webResponse.StatusCode;
			}
		}

		/// <summary>
		/// Reads the whole body as text and deserializes it as JSON into T. Failures are not
		/// translated, so callers see the raw WebException.
		/// </summary>
		internal async static Task<T> RunWebRequestAsync<T>(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = await httpWebRequest.GetResponseAsync())
			{
				using (var streamReader = new StreamReader(webResponse.GetResponseStream()))
				{
					return JsonConvert.DeserializeObject<T>(await streamReader.ReadToEndAsync());
				}
			}
		}

		internal static T RunWebRequest<T>(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = httpWebRequest.GetResponse())
			{
				using (var streamReader = new StreamReader(webResponse.GetResponseStream()))
				{
					return JsonConvert.DeserializeObject<T>(streamReader.ReadToEnd());
				}
			}
		}

		/// <summary>
		/// Returns the raw body text without parsing it.
		/// </summary>
		internal async static Task<string> WebRequestResultAsync(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = await httpWebRequest.GetResponseAsync())
			{
				using (var streamReader = new StreamReader(webResponse.GetResponseStream()))
				{
					return await streamReader.ReadToEndAsync();
				}
			}
		}

		internal static string WebRequestResult(HttpWebRequest httpWebRequest)
		{
			using (var webResponse = httpWebRequest.GetResponse())
			{
				using (var streamReader = new StreamReader(webResponse.GetResponseStream()))
				{
					return streamReader.ReadToEnd();
				}
			}
		}

		/// <summary>
		/// Serializes value with Json.NET and sends it as UTF-8. A string is written as a JSON
		/// string literal, so A1 goes out as four bytes with the quotes included. ContentLength is
		/// set before GetRequestStream opens the stream, and the same request is returned so the
		/// caller can read its response next.
		/// </summary>
		internal static HttpWebRequest WriteToWebRequest(HttpWebRequest httpWebRequest, object value)
		{
			var utf8Encoding = new UTF8Encoding();
			byte[] data = utf8Encoding.GetBytes(JsonConvert.SerializeObject(value));
			httpWebRequest.ContentLength = data.Length;
			httpWebRequest.Expect = _appJson;

			using (var requestStream = httpWebRequest.GetRequestStream())
			{
				requestStream.Write(data, 0, data.Length);
				requestStream.Flush();
				requestStream.Close();

				return httpWebRequest;
			}
		}

		/// <summary>
		/// Async form of WriteToWebRequest with the same order of steps. Await it before reading
		/// the response, since the body must be complete first.
		/// </summary>
		internal async static Task<HttpWebRequest> WriteToWebRequestAsync(HttpWebRequest httpWebRequest, object value)
		{
			var utf8Encoding = new UTF8Encoding();
			byte[] data = utf8Encoding.GetBytes(JsonConvert.SerializeObject(value));
			httpWebRequest.ContentLength = data.Length;
			httpWebRequest.Expect = _appJson;

			using (var requestStream = await httpWebRequest.GetRequestStreamAsync())
			{
				await requestStream.WriteAsync(data, 0, data.Length);

				await requestStream.FlushAsync();

				requestStream.Close();

				return httpWebRequest;
			}
		}

		/// <summary>
		/// Deserializes a successful JSON reply into T. A WebException carrying a 401 response
		/// becomes DatastoreAuthException. One carrying a 500 response becomes
		/// DatastoreInternalException with the body's "Message" value, which is null when that
		/// value is absent. Any other failure, including one with no response at all, is rethrown
		/// with its stack intact.
		/// </summary>
		internal static T GetResult<T>(HttpWebRequest httpWebRequest)
		{
			try
			{
				using (var httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
				{
					return GetResultStream<T>(httpWebResponse);
				}
			}
			catch (WebException ex)
			{
				HttpWebResponse resp = (HttpWebResponse)ex.Response;

				if (resp != null && resp.StatusCode == HttpStatusCode.Unauthorized)
				{
					throw new DatastoreAuthException("Unauthorized", ex);
				}
				else if (resp != null && resp.StatusCode == HttpStatusCode.InternalServerError)
				{
					// A 500 body that is not valid JSON makes the parser throw here, and that
					// exception leaves the catch block in place of the WebException.
					throw new DatastoreInternalException(GetResultStreamJTokenValue<string>(resp, "Message"), ex);
				}
				else
				{
					throw;
				}
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// Async twin of GetResult with the same status handling.
		/// </summary>
		internal async static Task<T> GetResultAsync<T>(HttpWebRequest httpWebRequest)
		{
			try
			{
				var httpWebResponse = await httpWebRequest.GetResponseAsync();

				using (var response = (HttpWebResponse)httpWebResponse)
				{
					return await GetResultStreamAsync<T>(response);
				}
			}
			catch (WebException ex)
			{
				HttpWebResponse resp = (HttpWebResponse)ex.Response;

				if (resp != null && resp.StatusCode == HttpStatusCode.Unauthorized)
				{
					throw new DatastoreAuthException("Unauthorized", ex);
				}
				else if (resp != null && resp.StatusCode == HttpStatusCode.InternalServerError)
				{
					throw new DatastoreInternalException(await GetResultStreamJTokenValueAsync<string>(resp, "Message"), ex);
				}
				else
				{
					throw;
				}
			}
			catch (Exception)
			{
				throw;
			}
		}

		private static T GetResultStream<T>(HttpWebResponse httpWebResponse)
		{
			using (StreamReader sr = new StreamReader(httpWebResponse.GetResponseStream()))
			{
				return JsonConvert.DeserializeObject<T>(sr.ReadToEnd());
			}
		}

		private async static Task<T> GetResultStreamAsync<T>(HttpWebResponse httpWebResponse)
		{
			using (StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream()))
			{
				return JsonConvert.DeserializeObject<T>(await streamReader.ReadToEndAsync());
			}
		}

		/// <summary>
		/// Returns the named property of a JSON object body, converted to T. It returns default(T),
		/// which is null for string, when the body is not an object, is an empty object, or lacks
		/// the key.
		/// </summary>
		private static T GetResultStreamJTokenValue<T>(HttpWebResponse httpWebResponse, string key)
		{
			using (StreamReader sr = new StreamReader(httpWebResponse.GetResponseStream()))
			{
				var jObject = JsonConvert.DeserializeObject(sr.ReadToEnd()) as JObject;

				if (jObject != null && jObject.HasValues && jObject[key] != null)
				{
					return jObject[key].Value<T>();
				}
			}

			return default(T);
		}

		private async static Task<T> GetResultStreamJTokenValueAsync<T>(HttpWebResponse httpWebResponse, string key)
		{
			using (StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream()))
			{
				var jsonString = await streamReader.ReadToEndAsync();
				var jObject = JsonConvert.DeserializeObject(jsonString) as JObject;

				if (jObject != null && jObject.HasValues && jObject[key] != null)
				{
					return jObject[key].Value<T>();
				}
			}

			return default(T);
		}

		/// <summary>
		/// Builds a URL query string from key/value pairs. A pair is dropped when its value is null
		/// or its ToString() is empty or whitespace, and the remaining pairs are form-encoded, so
		/// spaces become '+'. For (a,1), (b,null) and (c,"x y") the query holds a=1 and c=x+y after
		/// the '?'. When nothing is left the result is just "?", and a repeated key makes
		/// Dictionary.Add throw ArgumentException.
		/// </summary>
		public static string QueryBuilder(IEnumerable<KeyValuePair<string, object>> args)
		{
			string query;
			var formattedArgs = new Dictionary<string, string>();

			foreach (var pair in args)
			{
				if (pair.Value == null)
					continue;

				var value = pair.Value.ToString();
				if (string.IsNullOrEmpty(value) || string.IsNullOrWhiteSpace(value))
				{
					continue;
				}

				formattedArgs.Add(pair.Key, value);
			}

			using (var formContent = new FormUrlEncodedContent(formattedArgs))
			{
				// The encoded content is read through its async API and waited on synchronously.
				query = formContent.ReadAsStringAsync().GetAwaiter().GetResult();
			}

			return "?" + query;
		}
	}
}
