// Stand-in for the NorletraCore API (the site's datastore server): its routes, one handler each,
// sharing the store. To serve another route, add one line to the table below.
// Paths are {route}/{arg}/...[?query], found by verb, route and argument count; dates in the path are yyyy-MM-dd[ HH:mm:ss[.fff]].
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public enum Auth { Token, Credentials, None }

	/// <summary>One request: its path arguments, query, JSON body, the shared store and the request itself (its addresses).</summary>
	public class Call
	{
		public string[] Args;
		public NameValueCollection Query;
		public string Token;
		public JToken Body;
		public Store Store;
		public HttpListenerRequest Request;

		public string Arg(int i) => Args[i];
		public bool Bool(int i) => bool.TryParse(Args[i], out var value) ? value : throw new StandInException($"'{Args[i]}' is not True or False");
		public DateTime Date(int i) => Store.ParseDate(Args[i]);
		public JObject Json => Body as JObject ?? throw new StandInException("The request has no JSON object body");
		public JArray Array => Body as JArray ?? throw new StandInException("The request has no JSON array body");
		public List<string> Ids => Array.Select(id => (string)id).ToList();
	}

	public class Route
	{
		public string Verb, Name;
		public int ArgCount;
		public Auth Auth;
		public Func<Call, object> Handler;
		/// <summary>First path arguments of a shared route that answer without a token (NorleTraCentral/Status).</summary>
		public string[] NoAuth = new string[0];

		public Route(string verb, string name, int argCount, Func<Call, object> handler, Auth auth = Auth.Token)
		{
			Verb = verb; Name = name; ArgCount = argCount; Handler = handler; Auth = auth;
		}
	}

	public static class Routes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };

		public static readonly List<Route> All = new List<Route>
		{
			// Connection and token
			new Route("GET", "GetSecurityToken", 0, c => Program.IssueToken(), Auth.Credentials),
			new Route("GET", "isUp", 0, c => true, Auth.None),
			new Route("GET", "IsTokenValid", 1, c => Program.IsTokenValid(c.Arg(0)), Auth.None),
			new Route("GET", "GetTableUpdates", 0, c => new Dictionary<string, DateTime>(c.Store.Updates)),

			// Settings: {"SettingValue": value}; an unknown name answers without that key.
			new Route("GET", "GetSetting", 1, c => c.Store.Settings.TryGetValue(c.Arg(0), out var value)
				? new Dictionary<string, string> { ["SettingValue"] = value } : new Dictionary<string, string>()),
			new Route("POST", "SetSetting", 0, SetSetting),

			// Pupils and pupil events (PupilEvent with a ClubID is a club event)
			new Route("GET", "GetPupilList", 1, c => c.Store.All("Pupils").Where(p => c.Bool(0) || p["RecordEnabled"]?.Value<bool?>() != false)),
			new Route("GET", "GetPupilEvents", 4, c => c.Store.All("PupilEvent")
				.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
				.Where(e => c.Arg(2).Equals("ALL", StringComparison.OrdinalIgnoreCase) || (string)e["PupilID"] == c.Arg(2))
				.Select(e => c.Bool(3) ? e : Store.WithoutImages(e))),
			// Clubs with StartDate/EndDate are listed when they meet the range; clubs without dates always.
			new Route("GET", "ListClubs", 3, c => c.Store.All("Clubs").Where(k =>
				(Store.DateOf(k, "StartDate") ?? DateTime.MinValue) <= c.Date(1) && (Store.DateOf(k, "EndDate") ?? DateTime.MaxValue) >= c.Date(0))),

			// Staff (DBS) records and their sign-in events
			new Route("GET", "ObtainDBSRecordsByLastUpdated", 2, c => c.Store.Table("DBS")
				.Where(r => Store.InRange(r.Updated, c.Date(0), c.Date(1))).Select(r => r.Data)),
			new Route("GET", "GetBasicDBSRecord", 1, c => c.Store.Get("DBS", "ID", c.Arg(0)).Data),
			new Route("GET", "GetExtendedDBSRecords", 3, ExtendedDBSRecords),
			new Route("GET", "GetDBSEvents", 4, c => DBSEvents(c).Select(e => c.Bool(3) ? e : Store.WithoutImages(e))),
			new Route("POST", "AddDBSEvent", 0, AddDBSEvent),

			// Scan codes
			new Route("GET", "GetScanCodesByUserID", 1, c => c.Store.Where("ScanCodes", "SystemID", c.Arg(0))),
			new Route("GET", "ListAllScanCodes", 0, c => c.Store.All("ScanCodes")),

			// Visitors (ExtendedVisitorDetails) and their photos ({VisitorID, ImageData} in VisitorPhotos)
			new Route("GET", "GetVisitorEntitiesByLastUpdated", 2, c => c.Store.Table("Visitors")
				.Where(r => Store.InRange(r.Updated, c.Date(0), c.Date(1))).Select(r => r.Data)),
			new Route("GET", "GetVisitorEntitiesByActivityDate", 2, c => c.Store.All("Visitors")
				.Where(v => Store.InRange(Store.DateOf(v, "BasicDetails.LastActivityTime"), c.Date(0), c.Date(1)))),
			new Route("GET", "GetVisitorPhoto", 2, GetVisitorPhoto),

			// Prebooked visitors (BasicPreBookedDetails) and their activity (rows with a PreBookedID)
			new Route("GET", "GetPreBookedEntitiesChangedByDate", 2, c => c.Store.Table("Prebooked")
				.Where(r => Store.InRange(r.Updated, c.Date(0), c.Date(1))).Select(r => r.Data)),
			new Route("GET", "GetPrebookActivityByDate", 2, c => c.Store.Table("PrebookActivity")
				.Where(r => Store.InRange(r.Updated, c.Date(0), c.Date(1))).Select(r => r.Data)),
			new Route("POST", "AddPrebookedVisitor", 0, c => PeopleRoutes.Put(c, "Prebooked", "PreBookedID", c.Json)),
			new Route("DELETE", "DeletePrebookedVisitor", 1, c => PeopleRoutes.Remove(c, "Prebooked", "PreBookedID")),
			// Expected within the days; event attendees are those with an EventName.
			new Route("GET", "GetPrebookedVisitors", 6, c => c.Store.All("Prebooked")
				.Where(p => Store.InRange(Store.DateOf(p, "Expected"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
				.Where(p => string.IsNullOrEmpty((string)p["EventName"]) ? c.Bool(2) : c.Bool(3))
				.Select(p => ExtendedPrebook(c, p))),

			// Events ({EventID, EventName, StartDate, EndDate, Members: [ids], Questions: [...]})
			new Route("GET", "GetEventsByDate", 3, c => c.Store.All("Events")
				.Where(e => Store.InRange(Store.DateOf(e, "StartDate"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
				.Select(e => c.Bool(2) ? e : ManagementRoutes.Without(e, "Questions"))),
			new Route("GET", "GetEventsByMember", 1, c => c.Store.All("Events")
				.Where(e => e["Members"] is JArray members && members.Any(m => (string)m == c.Arg(0)))),

			// Groups, destinations and group tracking ({ID, Name, Enabled}; members {GroupID, PupilID};
			// activity {ActivityID, StartDateTime, Completed})
			new Route("GET", "ListGroupTrackingActivity", 3, c => c.Store.All("GroupTrackingActivity")
				.Where(a => Store.InRange(Store.DateOf(a, "StartDateTime"), c.Date(0), c.Date(1)) && (c.Bool(2) || !Store.Flag(a, "Completed")))),
			new Route("GET", "ListPupilGroups", 1, c => c.Store.All("PupilGroups").Where(g => c.Bool(0) || Store.Flag(g, "Enabled"))),
			new Route("GET", "ListPupilGroupMembers", 1, c => GroupMembers(c)),
			new Route("GET", "ListPupilGroupMembersSignedOut", 1, c => GroupMembers(c)
				.Where(m => (string)c.Store.Find("Pupils", "PupilID", (string)m["PupilID"])?.Data["LastActivity"] == "OUT")),
			new Route("GET", "ListDestinations", 1, c => c.Store.All("Destinations").Where(d => c.Bool(0) || Store.Flag(d, "Enabled"))),

			// A pupil's extended data, by the pupil's PersonID
			new Route("GET", "GetMedicalConditions", 1, c => PersonRows(c, "MedicalConditions")),
			new Route("GET", "GetDietaryRequirements", 1, c => PersonRows(c, "DietaryRequirements")),
			new Route("GET", "GetEmergencyContacts", 1, c => PersonRows(c, "EmergencyContacts")),

			// Licences (never a "NorleTra Anywhere" one, see Store.Add) and logs
			new Route("POST", "GetLicences", 0, c => c.Store.All("Licences")),
			new Route("POST", "WriteLog", 0, WriteLog),
		};

		/// <summary>GetDBSEvents/{dbsId|ALL}/{from}/{to}[/...]: the events of that record (or all) within the range.</summary>
		internal static IEnumerable<JObject> DBSEvents(Call c) => DBSEvents(c, c.Date(1), c.Date(2));

		internal static IEnumerable<JObject> DBSEvents(Call c, DateTime from, DateTime to) => c.Store.All("DBSEvents")
			.Where(e => c.Arg(0).Equals("ALL", StringComparison.OrdinalIgnoreCase) || (string)e["DBSID"] == c.Arg(0))
			.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), from, to));

		static object SetSetting(Call c)
		{
			var name = (string)c.Json["settingName"];
			if (string.IsNullOrEmpty(name))
				throw new StandInException("SetSetting needs a settingName");
			c.Store.Settings[name] = (string)c.Json["settingValue"] ?? "";
			c.Store.Stamp("Settings");
			return new Dictionary<string, string> { ["SettingValue"] = c.Store.Settings[name] };
		}

		/// <summary>Staff records of the kinds asked for ({staff}/{nonStaff}/{disabled}), each with its user.</summary>
		internal static object ExtendedDBSRecords(Call c) => StaffOfKind(c.Store.All("DBS"), c.Bool(0), c.Bool(1), c.Bool(2)).Select(d => ExtendedDBS(c.Store, d));

		internal static IEnumerable<JObject> StaffOfKind(IEnumerable<JObject> records, bool staff, bool nonStaff, bool disabled) =>
			records.Where(d => ((bool?)d["MemberOfStaff"] == true ? staff : nonStaff) && (disabled || (bool?)d["EnableRecord"] != false));

		internal static JObject ExtendedDBS(Store store, JObject d) =>
			new JObject { ["BasicDetails"] = d.DeepClone(), ["UserInfo"] = store.Find("Users", "DBSID", (string)d["ID"])?.Data.DeepClone() };

		/// <summary>Stores the event and carries it onto the staff record's last activity.</summary>
		internal static object AddDBSEvent(Call c)
		{
			var ev = c.Json;
			var record = c.Store.Get("DBS", "ID", (string)ev["DBSID"]);
			record.Data["LastActivity"] = ev["EventType"];
			record.Data["LastActivityDate"] = ev["EventDateTime"];
			record.Data["LastEventLocation"] = ev["Loc"];
			record.Updated = DateTime.Now;
			c.Store.Add("DBSEvents", ev, "DBS");
			return Ok;
		}

		static object GetVisitorPhoto(Call c)
		{
			c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0));
			var photo = c.Store.Find("VisitorPhotos", "VisitorID", c.Arg(0));
			return photo == null
				? new Dictionary<string, string> { ["response"] = "No photo held for visitor " + c.Arg(0) }
				: new Dictionary<string, string> { ["response"] = "OK", ["ImageData"] = (string)photo.Data["ImageData"] };
		}

		static JObject ExtendedPrebook(Call c, JObject prebook)
		{
			var id = (string)prebook["PreBookedID"];
			var result = new JObject { ["BasicDetails"] = prebook.DeepClone() };
			if (c.Bool(4))
				result["Activity"] = new JArray(c.Store.Where("PrebookActivity", "PreBookedID", id).Select(a => a.DeepClone()));
			if (c.Bool(5))
				result["Answers"] = new JArray(c.Store.Where("PrebookAnswers", "PreBookedID", id).Select(a => a.DeepClone()));
			return result;
		}

		static IEnumerable<JObject> GroupMembers(Call c)
		{
			c.Store.Get("PupilGroups", "ID", c.Arg(0));
			return c.Store.Where("PupilGroupMembers", "GroupID", c.Arg(0)).ToList();
		}

		static IEnumerable<JObject> PersonRows(Call c, string table)
		{
			c.Store.Get("Pupils", "PersonID", c.Arg(0));
			return c.Store.Where(table, "PersonID", c.Arg(0));
		}

		static object WriteLog(Call c)
		{
			var entry = c.Json;
			entry["LogDateTime"] = DateTime.Now;
			c.Store.Add("Logs", entry);
			Console.WriteLine($"WriteLog [{entry["LogType"]}] {entry["LogMessage"]}");
			return Ok;
		}
	}
}
