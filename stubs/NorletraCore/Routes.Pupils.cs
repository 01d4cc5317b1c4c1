// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.cs, .StaffRecordsPrebooksAndEvents.cs, .PupilsAndCustomQuestions.cs and .SitesScanCodesAndStaffEvents.cs build by hand
// (Pupils group), one handler each, sharing the store. Pupils changed, photographed and deleted, pupil events updated and
// read as session marks, custom questions, reasons, sites, MIS rules, staff absent or still signed in on a day, visitor
// lists and comments; and plain answers from the store: a table's columns, the tables a query names as XML, and the
// scan codes of signed-out visitors expired.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class PupilRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };
		/// <summary>A sent record's fields replace the held ones, nulls too; fields it does not carry stay.</summary>
		static readonly JsonMergeSettings Replace = new JsonMergeSettings { MergeNullValueHandling = MergeNullValueHandling.Merge };

		public static readonly List<Route> All = new List<Route>
		{
			// Pupils (PupilRecord): one changed, many added or replaced, deleted with their photos ({PupilID, Image} in PupilImages, "" when none)
			new Route("POST", "ChangePupil", 0, c =>
			{
				var pupil = c.Store.Get("Pupils", "PupilID", (string)c.Json["PupilID"]);
				pupil.Data.Merge(c.Json, Replace);
				PeopleRoutes.Touch(c, pupil, "Pupils");
				return new Dictionary<string, string>(Ok) { ["PupilID"] = (string)pupil.Data["PupilID"] };
			}),
			new Route("POST", "AddPupilLastActivityInformation", 0, c => { SiteRoutes.Each(c, p => PeopleRoutes.Put(c, "Pupils", "PupilID", p)); return Ok; }),
			new Route("DELETE", "DeletePupil", 1, c => ManagementRoutes.DeleteWith(c, "Pupils", "PupilID", "PupilImages", "PupilID")),
			new Route("DELETE", "DeleteAllPupils", 0, c =>
			{
				var count = c.Store.Table("Pupils").Count;
				c.Store.Table("Pupils").Clear();
				c.Store.Table("PupilImages").Clear();
				c.Store.Stamp("Pupils");
				return new Dictionary<string, string>(Ok) { ["Deleted"] = count.ToString() };
			}),
			new Route("GET", "GetPupilImage", 1, c =>
			{
				c.Store.Get("Pupils", "PupilID", c.Arg(0));
				return (string)c.Store.Find("PupilImages", "PupilID", c.Arg(0))?.Data["Image"] ?? "";
			}),
			new Route("POST", "ReplacePupilImage", 1, c =>
			{
				PeopleRoutes.Touch(c, c.Store.Get("Pupils", "PupilID", c.Arg(0)), "Pupils");
				return ManagementRoutes.Save(c.Store, "PupilImages", "PupilID", new JObject { ["PupilID"] = c.Arg(0), ["Image"] = c.Body }, null);
			}),
			// A sign-in's covert photo: the CovertImage of the event with that EventID ("" when none). Guess: GallaLia's
			// PupilEvent and DBSEvent carry neither field, so only an event sent with them (by a core) has one.
			new Route("GET", "GetPupilCovert", 1, c => (string)c.Store.Get("PupilEvent", "EventID", c.Arg(0)).Data["CovertImage"] ?? ""),
			new Route("GET", "GetDBSCovert", 1, c => (string)c.Store.Get("DBSEvents", "EventID", c.Arg(0)).Data["CovertImage"] ?? ""),

			// Pupil events: each sent one replaces the held event of its pupil and time; pupils with their events within the days
			// ({start}/{end}/{includeDisabled}/{images}), and events as session marks (PupilExtended)
			new Route("POST", "UpdatePupilEvents", 0, UpdatePupilEvents),
			new Route("GET", "GetPupilsWithEvents", 4, c => c.Store.All("Pupils").Where(p => c.Bool(2) || (bool?)p["RecordEnabled"] != false).Select(p => new JObject
			{
				["Pupil"] = p.DeepClone(),
				["Events"] = new JArray(c.Store.Where("PupilEvent", "PupilID", (string)p["PupilID"])
					.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
					.Select(e => c.Bool(3) ? e.DeepClone() : Store.WithoutImages(e))),
			}).ToList()),
			new Route("GET", "GetPupilExtended", 6, PupilExtended),

			// Custom questions ({QuestionID (int, given by the store), Question, ActiveForVisitors, Retired}; their order in
			// QuestionIndex), used in an event's Questions or by an answer held
			new Route("POST", "AddCustomQuestion", 0, c => ManagementRoutes.Save(c.Store, "CustomQuestions", "QuestionID", c.Json, ManagementRoutes.NextNumber)),
			new Route("DELETE", "DeleteCustomQuestion", 1, c => ManagementRoutes.DeleteWith(c, "CustomQuestions", "QuestionID", "QuestionIndex", "QuestionID")),
			new Route("GET", "IsCustomQuestionUsedInEvents", 1, c => c.Store.Get("CustomQuestions", "QuestionID", c.Arg(0)) != null
				&& c.Store.All("Events").Any(e => e["Questions"] is JArray questions && questions.Any(q => (string)q["QuestionID"] == c.Arg(0)))),
			new Route("GET", "HasQuestionBeenUsed", 1, c => c.Store.Get("CustomQuestions", "QuestionID", c.Arg(0)) != null
				&& new[] { "PrebookAnswers", "VisitorAnswers" }.Any(t => c.Store.Where(t, "QuestionID", c.Arg(0)).Any())),

			// Sign-in reasons ({ID, Description}); GetDBSReasonFrequencies/{start}/{end}: each reason held or given by a staff event
			// within the days, with how many of those events give it
			new Route("POST", "AddReason", 0, c => ManagementRoutes.Save(c.Store, "Reasons", "ID", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "GetDBSReasonFrequencies", 2, ReasonFrequencies),

			// Sites ({SiteID, Name, AuthKey}): a changed site keeps its AuthKey; listed without it
			new Route("POST", "AddSite", 0, c =>
			{
				c.Json["AuthKey"] = c.Store.Find("Sites", "SiteID", (string)c.Json["SiteID"])?.Data["AuthKey"];
				return ManagementRoutes.Save(c.Store, "Sites", "SiteID", c.Json, ManagementRoutes.NewGuid);
			}),
			new Route("DELETE", "DeleteSite", 1, c => ManagementRoutes.Delete(c.Store, "Sites", "SiteID", c.Arg(0))),
			new Route("GET", "GetSites", 0, c => c.Store.All("Sites").Select(s => ManagementRoutes.Without(s, "AuthKey"))),

			// MIS rules ({ID, Name, Rule})
			new Route("POST", "AddMISRule", 0, c => ManagementRoutes.Save(c.Store, "MISRules", "ID", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "GetMISRules", 0, c => c.Store.All("MISRules")),
			new Route("DELETE", "DeleteMISRule", 1, c => ManagementRoutes.Delete(c.Store, "MISRules", "ID", c.Arg(0))),

			// Staff (DBS) records: last change, evacuation groups, an e-mail address held by another record or user; on a day,
			// enabled staff with no IN event (absent) and enabled records whose last event is IN (stayed signed in); events with images
			new Route("GET", "LastDBSTableUpdate", 0, c => c.Store.LastUpdate("DBS")),
			new Route("GET", "GetAllUniqueEvacGroups", 0, c => Names(c.Store.All("DBS").Select(d => (string)d["EvacuationGroup"]))),
			new Route("GET", "IsEmailInUse", 2, EmailInUse),
			new Route("GET", "GetDBSAbsences", 1, c => OnDay(c, false, events => !events.Any(e => (string)e["EventType"] == "IN"))),
			new Route("GET", "GetStayedSignedInDBS", 1, c => OnDay(c, true, events => (string)events.LastOrDefault()?["EventType"] == "IN")),
			new Route("GET", "GetDBSEventsImg", 3, c => Routes.DBSEvents(c, Store.DayStart(c.Arg(1)), Store.DayEnd(c.Arg(2)))),
			// Check names, and custom field names ({FieldName, FieldValue} in extended companies' CustomFields). Guess: the
			// "unique" ones are those of enabled companies, "all unique" those of every company.
			new Route("GET", "GetUniqueChecks", 0, c => Names(c.Store.All("Checks").Select(k => (string)k["CheckName"]))),
			new Route("GET", "GetUniqueCustomFields", 0, c => CustomFields(c, false)),
			new Route("GET", "GetAllUniqueCustomFields", 0, c => CustomFields(c, true)),

			// Visitors: the latest sign-in of one visiting a staff member (asked without a token), the first activity held,
			// those active within the days with their photos, and comments (kept beside the visitor's BasicDetails)
			new Route("GET", "GetLatestVisitorSignInTimeByDBSID", 1, LatestVisitorSignIn, Auth.None),
			new Route("GET", "FirstVisitorDate", 0, c => c.Store.All("Visitors").Select(v => Store.DateOf(v, "BasicDetails.LastActivityTime")).Min() ?? DateTime.MinValue),
			new Route("GET", "GetFullVisitorList", 3, c => c.Store.All("Visitors")
				.Where(v => Store.InRange(Store.DateOf(v, "BasicDetails.LastActivityTime"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
				.Select(v => new JObject
				{
					["BasicDetails"] = v["BasicDetails"].DeepClone(),
					["Picture"] = c.Bool(2) ? c.Store.Find("VisitorPhotos", "VisitorID", (string)v.SelectToken("BasicDetails.VisitorID"))?.Data["ImageData"] : null,
				}).ToList()),
			new Route("POST", "UpdateVisitorComment", 0, c => ManagementRoutes.Mark(c.Store, "Visitors", "BasicDetails.VisitorID", (string)c.Json["VisitorID"], "Comment", c.Json["Comment"])),

			// Scan codes: those held by visitors who have signed out expire (removed); answers how many
			new Route("POST", "ExpireScanCodes", 0, c =>
			{
				var expired = c.Store.Table("ScanCodes").RemoveAll(r =>
					(string)c.Store.Find("Visitors", "BasicDetails.VisitorID", (string)r.Data["SystemID"])?.Data.SelectToken("BasicDetails.LastActivity") == "OUT");
				c.Store.Stamp("ScanCodes");
				return new Dictionary<string, string>(Ok) { ["Expired"] = expired.ToString() };
			}),

			// Tables: getColumns/{table} names each field its records hold with the JSON type of its values; GetXMLData and
			// GetXMLJoin answer the tables their Query names as XML (QueryXml)
			new Route("GET", "getColumns", 1, c =>
			{
				var columns = c.Store.All(c.Arg(0)).SelectMany(r => r.Properties()).GroupBy(p => p.Name)
					.ToDictionary(g => g.Key, g => g.Select(p => p.Value.Type).Where(t => t != JTokenType.Null).DefaultIfEmpty(JTokenType.Null).First().ToString());
				return columns.Count > 0 ? columns : throw new StandInException($"No records in table '{c.Arg(0)}'");
			}),
			new Route("POST", "GetXMLData", 0, QueryXml),
			new Route("POST", "GetXMLJoin", 0, QueryXml),
		};

		/// <summary>Distinct non-empty names, sorted.</summary>
		static List<string> Names(IEnumerable<string> names) => names.Where(n => !string.IsNullOrEmpty(n)).Distinct().OrderBy(n => n).ToList();

		static List<string> CustomFields(Call c, bool all) => Names(c.Store.All("ExtendedCompanies")
			.Where(x => all || (bool?)c.Store.Find("Companies", "CompanyID", (string)x["CompanyID"])?.Data["Enabled"] == true)
			.SelectMany(x => x["CustomFields"] as JArray ?? new JArray()).Select(f => (string)f["FieldName"]));

		/// <summary>Each sent event replaces the held one of the same pupil and time (all of them known, or none).</summary>
		static object UpdatePupilEvents(Call c)
		{
			var updates = new List<(Row Held, JObject Sent)>();
			SiteRoutes.Each(c, ev => updates.Add((c.Store.Table("PupilEvent").FirstOrDefault(r => (string)r.Data["PupilID"] == (string)ev["PupilID"]
				&& Store.DateOf(r.Data, "EventDateTime") == Store.DateOf(ev, "EventDateTime"))
				?? throw new StandInException($"No event of pupil '{ev["PupilID"]}' at {ev["EventDateTime"]}"), ev)));
			foreach (var (held, sent) in updates)
			{
				held.Data.Merge(sent, Replace);
				held.Updated = DateTime.Now;
			}
			c.Store.Stamp("PupilEvent");
			return Ok;
		}

		/// <summary>GetPupilExtended/{from}/{to}/{pupilId|ALL}/{eventType|ALL}/{lowerSchool}/{sixthForm}: the events within the range
		/// as session marks: the pupil's PersonID, AM before noon else PM, and the pupil's mark for that session. The sixth form is
		/// the year groups in the setting &lt;SixthFormYearGroups&gt; (separated by |), the lower school the rest.</summary>
		static object PupilExtended(Call c)
		{
			c.Store.Settings.TryGetValue("<SixthFormYearGroups>", out var years);
			var sixthForm = (years ?? "").Split('|');
			bool Matches(JObject e, string field, int arg) => c.Arg(arg).Equals("ALL", StringComparison.OrdinalIgnoreCase) || string.Equals((string)e[field], c.Arg(arg), StringComparison.OrdinalIgnoreCase);
			return c.Store.All("PupilEvent")
				.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), c.Date(0), c.Date(1)) && Matches(e, "PupilID", 2) && Matches(e, "EventType", 3))
				.Select(e => (Event: e, Pupil: c.Store.Find("Pupils", "PupilID", (string)e["PupilID"])?.Data))
				.Where(x => x.Pupil != null && (sixthForm.Contains((string)x.Pupil["Year"]) ? c.Bool(5) : c.Bool(4)))
				.Select(x =>
				{
					var session = Store.DateOf(x.Event, "EventDateTime").Value.Hour < 12 ? "AM" : "PM";
					return new JObject { ["PersonID"] = x.Pupil["PersonID"], ["EventDateTime"] = x.Event["EventDateTime"], ["Session"] = session, ["Mark"] = x.Pupil[session + "Mark"] };
				}).ToList();
		}

		/// <summary>Enabled staff (and non-staff, when asked) whose events on the day ({date}, oldest first) pass the test.</summary>
		static List<JObject> OnDay(Call c, bool nonStaff, Func<List<JObject>, bool> test)
		{
			var day = Store.DayStart(c.Arg(0));
			return Routes.StaffOfKind(c.Store.All("DBS"), true, nonStaff, false).Where(d => test(c.Store.Where("DBSEvents", "DBSID", (string)d["ID"])
				.Where(e => Store.DateOf(e, "EventDateTime")?.Date == day).OrderBy(e => Store.DateOf(e, "EventDateTime")).ToList())).ToList();
		}

		static object ReasonFrequencies(Call c)
		{
			var events = c.Store.All("DBSEvents").Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1)))).ToList();
			return c.Store.All("Reasons").Select(r => (string)r["Description"]).Concat(events.Select(e => (string)e["Reason"]))
				.Where(r => !string.IsNullOrEmpty(r)).Distinct().ToDictionary(r => r, r => events.Count(e => (string)e["Reason"] == r));
		}

		/// <summary>IsEmailInUse/{email}/{dbsId}: whether a staff record or user other than dbsId holds the address, and which.
		/// Guess of the reply's keys: GallaLia reads a dictionary ({response, InUse, DBSID}).</summary>
		static object EmailInUse(Call c)
		{
			bool Same(JToken address) => string.Equals((string)address, c.Arg(0), StringComparison.OrdinalIgnoreCase);
			var holder = c.Store.All("DBS").Where(d => Same(d["EmailAddress"])).Select(d => (string)d["ID"])
				.Concat(c.Store.All("Users").Where(u => Same(u["Email"])).Select(u => (string)u["DBSID"]))
				.FirstOrDefault(id => !string.Equals(id, c.Arg(1), StringComparison.OrdinalIgnoreCase));
			return new Dictionary<string, string>(Ok) { ["InUse"] = (holder != null).ToString(), ["DBSID"] = holder };
		}

		/// <summary>The latest sign-in of a visitor of the staff member: an IN of a prebook naming its DBSID, or the last
		/// activity of a visitor signed in and Visiting its name; null when there is none.</summary>
		static object LatestVisitorSignIn(Call c)
		{
			var staff = c.Store.Get("DBS", "ID", c.Arg(0)).Data;
			var name = $"{staff["FirstName"]} {staff["Surname"]}";
			var prebooks = c.Store.Where("Prebooked", "DBSID", c.Arg(0)).Select(p => (string)p["PreBookedID"]).ToList();
			return c.Store.All("PrebookActivity").Where(a => (string)a["Action"] == "IN" && prebooks.Contains((string)a["PreBookedID"])).Select(a => Store.DateOf(a, "ActionDateTime"))
				.Concat(c.Store.All("Visitors").Select(v => (JObject)v["BasicDetails"])
					.Where(v => string.Equals((string)v["Visiting"], name, StringComparison.OrdinalIgnoreCase) && (string)v["LastActivity"] == "IN")
					.Select(v => Store.DateOf(v, "LastActivityTime")))
				.Max();
		}

		const string TableName = @"(?:\[?\w+\]?\.)?\[?(\w+)\]?";

		/// <summary>GetXMLData and GetXMLJoin with {Query}: the stand-in runs no SQL. It answers the records of the table named
		/// after FROM, each joined with the records of every table named after a JOIN whose fields in its ON clause are equal,
		/// as XML: &lt;Table&gt;&lt;Row&gt;...&lt;/Row&gt;...&lt;/Table&gt;, one element a field. Other clauses are not read.</summary>
		static object QueryXml(Call c)
		{
			var query = (string)c.Json["Query"] ?? "";
			var from = Regex.Match(query, @"\bFROM\s+" + TableName, RegexOptions.IgnoreCase);
			if (!from.Success)
				throw new StandInException("The query names no table after FROM");
			var rows = c.Store.All(from.Groups[1].Value).Select(r => (JObject)r.DeepClone()).ToList();
			foreach (Match join in Regex.Matches(query, @"\bJOIN\s+" + TableName + @".*?\bON\s+" + TableName + @"\s*=\s*" + TableName, RegexOptions.IgnoreCase | RegexOptions.Singleline))
			{
				var other = c.Store.All(join.Groups[1].Value).ToList();
				string left = join.Groups[2].Value, right = join.Groups[3].Value;
				bool Equal(JToken a, JToken b) => (string)a is string value && value == (string)b;
				rows = rows.SelectMany(r => other.Where(o => Equal(r[left], o[right]) || Equal(r[right], o[left])).Select(o =>
				{
					var joined = (JObject)r.DeepClone();
					joined.Merge(o);
					return joined;
				})).ToList();
			}
			return JsonConvert.DeserializeXmlNode(new JObject { [from.Groups[1].Value] = new JObject { ["Row"] = new JArray(rows) } }.ToString()).OuterXml;
		}
	}
}
