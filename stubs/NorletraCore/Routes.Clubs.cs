// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.ClubsIncidentsAndLanguages.cs and ClientFunctions.PupilGroupsTrackingAndMarks.cs build by hand
// (Clubs group), one handler each, sharing the store. Recurring clubs and their members and actions, incidents by type and
// their locations, groups of invitees, pupil groups, destinations, recurring events and external marks deleted or listed;
// the MIS and NorleTra Anywhere tests answered from the settings held (nothing is contacted), MIS updates recorded in
// MISRequests for CheckRequest, and Report Builder reports kept as files below the working directory (Cloud/{eid}/Reports/{id}).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class ClubRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
			// Recurring clubs ({ID, Name}, kept in Clubs: those without StartDate/EndDate), their members ({ClubID, PupilID})
			// and actions (the club's pupil events: {ClubID, PupilID, Action, DayOfWeek})
			new Route("POST", "AddRecurringClub", 0, c => PeopleRoutes.Put(c, "Clubs", "ID", c.Json)),
			new Route("GET", "ListRecurringClubs", 0, c => c.Store.All("Clubs").Where(k => Store.DateOf(k, "StartDate") == null && Store.DateOf(k, "EndDate") == null)),
			new Route("DELETE", "DeleteRecurringClub", 1, c => ManagementRoutes.DeleteWith(c, "Clubs", "ID", "ClubMembers", "ClubID")),
			// ListClubMembersByClubs/{returnActions}/{returnPupilInfo} with the club ids as body: each member, with its
			// actions in the club ("Actions") and its pupil record ("Pupil") when asked
			new Route("POST", "ListClubMembersByClubs", 2, c => c.Ids.SelectMany(id => { c.Store.Get("Clubs", "ID", id); return c.Store.Where("ClubMembers", "ClubID", id); }).Select(m =>
			{
				var member = (JObject)m.DeepClone();
				if (c.Bool(0))
					member["Actions"] = new JArray(ClubActions(c.Store, (string)m["ClubID"]).Where(a => (string)a["PupilID"] == (string)m["PupilID"]));
				if (c.Bool(1))
					member["Pupil"] = c.Store.Find("Pupils", "PupilID", (string)m["PupilID"])?.Data.DeepClone();
				return member;
			}).ToList()),
			new Route("DELETE", "DeleteClubMember", 2, c => ManagementRoutes.RemoveAll(c.Store, "ClubMembers", m => (string)m["ClubID"] == c.Arg(0) && (string)m["PupilID"] == c.Arg(1), $"pupil {c.Arg(1)} in club {c.Arg(0)}", "Clubs")),
			new Route("GET", "GetClubActions", 1, c => { c.Store.Get("Clubs", "ID", c.Arg(0)); return ClubActions(c.Store, c.Arg(0)); }),

			// Incidents by type; their locations are the seed's IncidentLocations ({Name}), since an incident holds none
			new Route("GET", "GetIncidentByType", 1, c => c.Store.Where("Incidents", "IncidentType", c.Arg(0))),
			new Route("GET", "IncidentLocations", 0, c => c.Store.All("IncidentLocations").Select(l => (string)l["Name"])),

			// Groups of invitees ({GroupID, GroupName}; members {GroupID, MemberID}): a member leaves every group, a group goes with its members
			new Route("GET", "DeleteGroupMember", 1, c => ManagementRoutes.RemoveAll(c.Store, "GroupMembers", m => (string)m["MemberID"] == c.Arg(0), "member " + c.Arg(0), "Groups")),
			new Route("DELETE", "DeleteGroup", 1, c => ManagementRoutes.DeleteWith(c, "Groups", "GroupID", "GroupMembers", "GroupID")),

			// Pupil groups ({ID, Name, Enabled}; members {GroupID, PupilID}), destinations and recurring events
			new Route("DELETE", "DeletePupilGroup", 1, c => ManagementRoutes.DeleteWith(c, "PupilGroups", "ID", "PupilGroupMembers", "GroupID")),
			new Route("GET", "ListPupilGroupsBelongedTo", 1, c =>
			{
				c.Store.Get("Pupils", "PupilID", c.Arg(0));
				var groups = c.Store.Where("PupilGroupMembers", "PupilID", c.Arg(0)).Select(m => (string)m["GroupID"]).ToList();
				return c.Store.All("PupilGroups").Where(g => groups.Contains((string)g["ID"]));
			}),
			new Route("DELETE", "DeletePupilFromGroup", 2, c => ManagementRoutes.RemoveAll(c.Store, "PupilGroupMembers", m => (string)m["PupilID"] == c.Arg(0) && (string)m["GroupID"] == c.Arg(1), $"pupil {c.Arg(0)} in group {c.Arg(1)}", "PupilGroups")),
			new Route("DELETE", "DeleteDestination", 1, c => ManagementRoutes.Delete(c.Store, "Destinations", "ID", c.Arg(0))),
			new Route("DELETE", "DeleteRecurringEvent", 1, c => ManagementRoutes.Delete(c.Store, "RecurringEvents", "ID", c.Arg(0))),
			new Route("GET", "GetExternalMarksByExceptionState", 1, c => c.Store.All("ExternalMarks").Where(m => Store.Flag(m, "ExceptionState") == c.Bool(0))),

			// MIS updates asked for ({RequestID, Request, MIS, Requested, Status} in MISRequests; the stand-in runs no import,
			// so a request stays Queued, or is refused when no MIS is set up) and reported by CheckRequest
			new Route("GET", "UpdatePupilsFromMIS", 0, c => MISRequest(c, "UpdatePupilsFromMIS")),
			new Route("GET", "UpdateStaffFromMIS", 0, c => MISRequest(c, "UpdateStaffFromMIS")),
			new Route("GET", "ForceMISPupils", 0, c => MISRequest(c, "ForceMISPupils")),
			new Route("GET", "ForceMISStaff", 0, c => MISRequest(c, "ForceMISStaff")),
			new Route("GET", "CheckRequest", 1, c => c.Store.Get("MISRequests", "RequestID", c.Arg(0)).Data),
			// Which SIMS Connect and NorleTra Anywhere settings are held (secrets as set or not set); neither is contacted
			new Route("GET", "MISTest", 0, c => SettingsHeld(c.Store, new[] { "<MISUsed>", "<SIMSConnectURL>", "<SIMSConnectorVersion>" }, "<SIMSConnectKey>")),
			new Route("GET", "TestAnywhere", 0, c =>
			{
				var answer = SettingsHeld(c.Store, new[] { "<NorletraAnywhereHost>", "<NorletraAnywhereEid>", "<NorletraAnywhereApiUsername>", "<NorletraAnywhereUseProxy>" }, "<NorletraAnywhereApiPassword>");
				answer["Licence"] = c.Store.All("Licences").Any(l => (string)l["Description"] == Store.AnywhereLicence) ? "held" : "no NorleTra Anywhere licence held";
				return answer;
			}),

			// Report Builder: an uploaded report ({ReportName, ReportData}) is kept in Reports ({ID, Name, Report}, by Name) and
			// written as UTF-16 to Cloud/{eid}/Reports/{ID} (eid: the setting <NorletraAnywhereEid>); GenerateReport/{eid}/{id}
			// answers that file's text, RemoveReportFromCloud/{eid}/{id} deletes it (false when there is none)
			new Route("POST", "UploadReportToCloud", 0, UploadReport),
			new Route("GET", "GenerateReport", 2, c => File.Exists(CloudReport(c.Arg(0), c.Arg(1))) ? File.ReadAllText(CloudReport(c.Arg(0), c.Arg(1)))
				: throw new StandInException($"No report {c.Arg(1)} in the cloud of {c.Arg(0)}")),
			new Route("GET", "RemoveReportFromCloud", 2, c =>
			{
				var path = CloudReport(c.Arg(0), c.Arg(1));
				if (!File.Exists(path))
					return false;
				File.Delete(path);
				return true;
			}),
		};

		/// <summary>The club's pupil events as actions, with the day of the week of each.</summary>
		static IEnumerable<JObject> ClubActions(Store store, string clubId) => store.Where("PupilEvent", "ClubID", clubId).Select(e => new JObject
		{
			["ClubID"] = clubId, ["PupilID"] = e["PupilID"], ["Action"] = e["EventType"], ["DayOfWeek"] = Store.DateOf(e, "EventDateTime")?.DayOfWeek.ToString(),
		}).ToList();

		static Dictionary<string, string> MISRequest(Call c, string request)
		{
			c.Store.Settings.TryGetValue("<MISUsed>", out var mis);
			var id = Guid.NewGuid().ToString();
			var status = string.IsNullOrEmpty(mis) ? "Refused: no MIS set up (<MISUsed>)" : "Queued";
			c.Store.Add("MISRequests", new JObject { ["RequestID"] = id, ["Request"] = request, ["MIS"] = mis, ["Requested"] = DateTime.Now, ["Status"] = status });
			return new Dictionary<string, string> { ["response"] = string.IsNullOrEmpty(mis) ? status : "OK", ["RequestID"] = id };
		}

		/// <summary>The settings' values (secrets as "set") or "not set", by name without brackets; response names those missing.</summary>
		static Dictionary<string, string> SettingsHeld(Store store, string[] shown, params string[] secret)
		{
			string Held(string name) => store.Settings.TryGetValue(name, out var value) && value != "" ? value : null;
			var answer = shown.Concat(secret).ToDictionary(n => n.Trim('<', '>'), n => Held(n) == null ? "not set" : secret.Contains(n) ? "set" : Held(n));
			var missing = shown.Concat(secret).Where(n => Held(n) == null).ToList();
			answer["response"] = missing.Count == 0 ? "All settings held (not contacted)" : "Not set: " + string.Join(", ", missing);
			return answer;
		}

		static string CloudReport(string eid, string id) => AdminRoutes.BelowHere($"Cloud/{eid}/Reports/{id}");

		static object UploadReport(Call c)
		{
			var name = (string)c.Json["ReportName"];
			if (string.IsNullOrEmpty(name) || !c.Store.Settings.TryGetValue("<NorletraAnywhereEid>", out var eid) || eid == "")
				throw new StandInException("UploadReportToCloud needs a ReportName and the setting <NorletraAnywhereEid>");
			var report = new JObject { ["ID"] = c.Store.Find("Reports", "Name", name)?.Data["ID"], ["Name"] = name, ["Report"] = c.Json["ReportData"] };
			var path = CloudReport(eid, SiteRoutes.Upsert(c.Store, "Reports", "ID", report));
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			File.WriteAllText(path, (string)report["Report"] ?? "", Encoding.Unicode);
			return true;
		}
	}
}
