// Stand-in for the NorletraCore API (the site's datastore server), which is not part of this
// repository and cannot be had: an HTTP server on 127.0.0.1 answering the routes in Routes*.cs
// from the in-memory Store, seeded from a JSON file. Headers as GallaLia sends them: GetSecurityToken
// checks Username, Password and PartnerId and hands out a token that later calls carry as
// SecurityToken. Bad credentials or token: 401. A request it cannot serve with what it holds: 500
// with {"Message": ...}. It holds no "NorleTra Anywhere" licence, and nothing gives it one.
//
// mono NorletraCore.exe [--seed FILE] [--port N] [--user NAME] [--password PW] [--partner ID]
//                       [--set "<SettingName>=value"]...
// Defaults come from the seed's "Core" object; --port 0 takes a free port. At start it writes
// C:/ProgramData/NorleTra/NorleTra Core/1.0.0.0/ConnectionSettings.norleTra below the working
// directory, pointing at itself, then prints "NorletraCore stand-in ready on URL".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	/// <summary>The connection settings file's shape, as the service reads it (DatastoreClient.vb).</summary>
	public class EncryptedConnectionSettings
	{
		[XmlElement("pilot")] public string BaseURL;
		[XmlElement("foot")] public string Username;
		[XmlElement("future")] public string Password;
		[XmlElement("fashionable")] public string PartnerId;
		[XmlElement("jellyfish")] public string Location;
	}

	public static class Program
	{
		public const string ConnectionSettingsPath = "C:/ProgramData/NorleTra/NorleTra Core/1.0.0.0/ConnectionSettings.norleTra";

		static string _username, _password, _partnerId;
		static Store _store;
		static readonly Dictionary<string, string> _tokens = new Dictionary<string, string>();
		static readonly Dictionary<string, Route> _routes = Routes.All.Concat(PeopleRoutes.All).Concat(SiteRoutes.All).Concat(ManagementRoutes.All).Concat(CentralRoutes.All).Concat(RecordRoutes.All).Concat(AdminRoutes.All).Concat(AccessRoutes.All).Concat(ClientRoutes.All).Concat(PupilRoutes.All).Concat(DashboardRoutes.All).Concat(ClubRoutes.All).Concat(OrderRoutes.All).ToDictionary(r => $"{r.Verb} {r.Name} {r.ArgCount}", StringComparer.OrdinalIgnoreCase);

		/// <summary>The stand-in's own URL, and the name of the seed file its store was loaded from.</summary>
		public static string BaseUrl { get; private set; }
		public static string DatabaseName { get; private set; }

		public static int Main(string[] args)
		{
			var options = new Dictionary<string, string>();
			var settings = new List<string>();
			for (int i = 0; i + 1 < args.Length; i += 2)
			{
				if (args[i] == "--set")
					settings.Add(args[i + 1]);
				else
					options[args[i].TrimStart('-')] = args[i + 1];
			}

			var seedPath = options.TryGetValue("seed", out var s) ? s : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.json");
			var seed = JObject.Parse(File.ReadAllText(seedPath));
			var core = (JObject)seed["Core"] ?? new JObject();
			_username = Option(options, "user", core, "Username");
			_password = Option(options, "password", core, "Password");
			_partnerId = Option(options, "partner", core, "PartnerId");
			int port = int.Parse(Option(options, "port", core, "Port"));
			if (port == 0)
				port = FreePort();

			_store = Store.Load(seed);
			DatabaseName = Path.GetFileNameWithoutExtension(seedPath);
			foreach (var setting in settings)
			{
				int eq = setting.IndexOf('=');
				_store.Settings[setting.Substring(0, eq)] = setting.Substring(eq + 1);
			}

			var baseUrl = BaseUrl = $"http://127.0.0.1:{port}/";
			var listener = new HttpListener();
			listener.Prefixes.Add(baseUrl);
			listener.Start();
			WriteConnectionSettings(baseUrl);
			Console.WriteLine("NorletraCore stand-in ready on " + baseUrl);
			Console.Out.Flush();

			while (true)
			{
				var context = listener.GetContext();
				ThreadPool.QueueUserWorkItem(_ => Serve(context));
			}
		}

		static string Option(Dictionary<string, string> options, string name, JObject core, string seedName) =>
			options.TryGetValue(name, out var value) ? value : (string)core[seedName] ?? throw new ArgumentException($"--{name} is needed (or Core.{seedName} in the seed)");

		static int FreePort()
		{
			var probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			return port;
		}

		/// <summary>Writes the file the local Core's install leaves for the service, encrypted with this machine's key.</summary>
		static void WriteConnectionSettings(string baseUrl)
		{
			var key = HardwareFingerprintGenerator.HardwareFingerprintGenerator.GetSafeIdentifierCpuBiosMbu();
			var settings = new EncryptedConnectionSettings
			{
				BaseURL = EncDecLib.EncryptString(baseUrl, key),
				Username = EncDecLib.EncryptString(_username, key),
				Password = EncDecLib.EncryptString(_password, key),
				PartnerId = EncDecLib.EncryptString(_partnerId, key),
				Location = EncDecLib.EncryptString("127.0.0.1", key),
			};
			Directory.CreateDirectory(Path.GetDirectoryName(ConnectionSettingsPath));
			using (var writer = new StreamWriter(ConnectionSettingsPath))
				new XmlSerializer(typeof(EncryptedConnectionSettings)).Serialize(writer, settings);
		}

		/// <summary>A new token for the user (the site's API user when none is named).</summary>
		public static string IssueToken(string user = null)
		{
			var token = Guid.NewGuid().ToString("N");
			lock (_tokens)
				_tokens.Add(token, user ?? _username);
			return token;
		}

		public static bool IsTokenValid(string token)
		{
			lock (_tokens)
				return token != null && _tokens.ContainsKey(token);
		}

		/// <summary>The user name the token was issued to.</summary>
		public static string TokenUser(string token)
		{
			lock (_tokens)
				return token != null && _tokens.TryGetValue(token, out var user) ? user : throw new StandInException("Unknown token");
		}

		static bool Authorised(Route route, HttpListenerRequest request)
		{
			switch (route.Auth)
			{
				case Auth.None:
					return true;
				case Auth.Credentials:
					return request.Headers["Username"] == _username && request.Headers["Password"] == _password && request.Headers["PartnerId"] == _partnerId;
				default:
					return IsTokenValid(request.Headers["SecurityToken"]);
			}
		}

		static void Serve(HttpListenerContext context)
		{
			int status = 200;
			string reply;
			try
			{
				var request = context.Request;
				var path = request.RawUrl.Split('?')[0].Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).Select(Uri.UnescapeDataString).ToArray();
				string body;
				using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
					body = reader.ReadToEnd();

				if (path.Length == 0 || !_routes.TryGetValue($"{request.HttpMethod} {path[0]} {path.Length - 1}", out var route))
				{
					status = 404;
					reply = Message($"No route {request.HttpMethod} {request.RawUrl}");
				}
				else if (!route.NoAuth.Contains(path.ElementAtOrDefault(1), StringComparer.OrdinalIgnoreCase) && !Authorised(route, request))
				{
					status = 401;
					reply = Message("Unauthorized");
				}
				else
				{
					var call = new Call { Args = path.Skip(1).ToArray(), Query = request.QueryString, Token = request.Headers["SecurityToken"], Body = body.Trim().Length > 0 ? JToken.Parse(body) : null, Store = _store, Request = request };
					lock (_store)
						reply = JsonConvert.SerializeObject(route.Handler(call));
				}
			}
			catch (Exception ex) when (ex is StandInException || ex is JsonException)
			{
				status = 500;
				reply = Message(ex.Message);
			}
			catch (Exception ex)
			{
				status = 500;
				reply = Message(ex.ToString());
			}

			try
			{
				var data = Encoding.UTF8.GetBytes(reply);
				context.Response.StatusCode = status;
				context.Response.ContentType = "application/json";
				context.Response.ContentLength64 = data.Length;
				context.Response.OutputStream.Write(data, 0, data.Length);
				context.Response.OutputStream.Close();
			}
			catch (Exception ex)
			{
				Console.WriteLine("NorletraCore stand-in: reply failed: " + ex.Message);
			}
		}

		static string Message(string text) => JsonConvert.SerializeObject(new Dictionary<string, string> { ["Message"] = text });
	}
}
