// Stand-in for the NorletraCore API: the routes that GallaLia's tests call (People group), one handler each, sharing the store.
// Settings, users, visitors, prebooked visitors, staff records and events, pupils and pupil events,
// clubs, pupil groups, destinations, group tracking (trips) and scan codes, beside those in Routes.cs.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class PeopleRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };

		public static readonly List<Route> All = new List<Route>
		{
			// Settings
			new Route("GET", "GetAllSettings", 0, c => new Dictionary<string, string>(c.Store.Settings)),
			new Route("GET", "DelSetting", 1, c =>
			{
				if (!c.Store.Settings.Remove(c.Arg(0)))
					throw new StandInException($"No setting '{c.Arg(0)}'");
				c.Store.Stamp("Settings");
				return Ok;
			}),

			// Users (NorleTraUser, by DBSID); their permissions are the user's fields, Suspended among them.
			new Route("POST", "AddUser", 0, c => Put(c, "Users", "DBSID", c.Json)),
			new Route("GET", "GetUserByID", 1, c => c.Store.Get("Users", "DBSID", c.Arg(0)).Data),
			new Route("GET", "GetUserByEmail", 1, c => c.Store.Get("Users", "Email", c.Arg(0)).Data),
			new Route("GET", "GetAllNorleTraUsers", 1, c => c.Store.All("Users").Where(u => c.Bool(0) || !Store.Flag(u, "Suspended"))),
			new Route("POST", "SetUserPermission", 2, c => SetUserField(c, c.Arg(0), c.Arg(1))),
			new Route("POST", "SuspendUser", 1, c => { SetUserField(c, "Suspended", c.Arg(0)); return Ok; }),

			// Visitors (ExtendedVisitorDetails): signing in stores the visitor as IN now, signing out marks it OUT.
			new Route("POST", "SignInVisitor", 0, SignInVisitor),
			new Route("POST", "SignVisitorOut", 0, c =>
			{
				var sent = c.Json["BasicDetails"] as JObject;
				var row = c.Store.Get("Visitors", "BasicDetails.VisitorID", (string)sent?["VisitorID"]);
				var details = (JObject)row.Data["BasicDetails"];
				details["LastActivity"] = "OUT";
				details["LastActivityTime"] = DateTime.Now;
				if (!string.IsNullOrEmpty((string)sent["LastLocation"]))
					details["LastLocation"] = sent["LastLocation"];
				Touch(c, row, "Visitors");
				return Ok;
			}),
			new Route("GET", "GetVisitorDetailsById", 3, c => c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0)).Data),
			// The visitor shape holds no site, so every visitor stands on the site asked for.
			new Route("GET", "getCurrentlySignedInVisitors", 3, c => c.Store.All("Visitors")
				.Where(v => (string)v.SelectToken("BasicDetails.LastActivity") == "IN")),

			// Prebooked visitors: their activity, and one by id with its activity and answers
			new Route("POST", "AddPrebookedAction", 0, c =>
			{
				var action = c.Json;
				var prebook = c.Store.Get("Prebooked", "PreBookedID", (string)action["PreBookedID"]);
				prebook.Data["LastLocation"] = action["Location"];
				Touch(c, prebook, "Prebooked");
				c.Store.Add("PrebookActivity", action);
				return Ok;
			}),
			new Route("GET", "GetPrebookDetailsById", 1, c => new JObject
			{
				["BasicDetails"] = c.Store.Get("Prebooked", "PreBookedID", c.Arg(0)).Data.DeepClone(),
				["Activity"] = new JArray(c.Store.Where("PrebookActivity", "PreBookedID", c.Arg(0)).Select(a => a.DeepClone())),
				["Answers"] = new JArray(c.Store.Where("PrebookAnswers", "PreBookedID", c.Arg(0)).Select(a => a.DeepClone())),
			}),

			// Staff (DBS) records: BasicDetails in DBS, UserInfo in Users
			new Route("POST", "AddDBSRecord", 0, AddDBSRecord),
			new Route("GET", "GetExtendedDBSRecord", 1, c => new JObject
			{
				["BasicDetails"] = c.Store.Get("DBS", "ID", c.Arg(0)).Data.DeepClone(),
				["UserInfo"] = c.Store.Find("Users", "DBSID", c.Arg(0))?.Data.DeepClone(),
			}),
			new Route("DELETE", "DeleteDBSRecord", 1, c => ManagementRoutes.DeleteWith(c, "DBS", "ID", "Users", "DBSID")),
			// Staff sign-in: enabled records whose last event was IN
			new Route("GET", "GetDBSCurrentlySignedIn", 0, c => c.Store.All("DBS")
				.Where(d => (string)d["LastActivity"] == "IN" && (bool?)d["EnableRecord"] != false)),

			// Pupils and pupil events: an event carries onto its pupil's last activity
			new Route("POST", "AddPupilRecord", 0, c => Put(c, "Pupils", "PupilID", c.Json)),
			new Route("GET", "GetPupil", 1, c => c.Store.Get("Pupils", "PupilID", c.Arg(0)).Data),
			new Route("POST", "DisablePupil", 1, c =>
			{
				var pupil = c.Store.Get("Pupils", "PupilID", c.Arg(0));
				pupil.Data["RecordEnabled"] = false;
				Touch(c, pupil, "Pupils");
				return Ok;
			}),
			new Route("POST", "AddPupilEvents", 0, AddPupilEvents),

			// Clubs, pupil groups and their members, destinations and group tracking activities (trips)
			new Route("POST", "addClub", 0, c => Put(c, "Clubs", "ID", c.Json)),
			new Route("GET", "GetClub", 1, c => c.Store.Get("Clubs", "ID", c.Arg(0)).Data),
			new Route("POST", "AddPupilGroup", 0, c => Put(c, "PupilGroups", "ID", c.Json)),
			new Route("POST", "AddPupilToGroup", 2, c =>
			{
				c.Store.Get("Pupils", "PupilID", c.Arg(0));
				c.Store.Get("PupilGroups", "ID", c.Arg(1));
				if (!c.Store.Where("PupilGroupMembers", "GroupID", c.Arg(1)).Any(m => (string)m["PupilID"] == c.Arg(0)))
					c.Store.Add("PupilGroupMembers", new JObject { ["GroupID"] = c.Arg(1), ["PupilID"] = c.Arg(0) }, "PupilGroups");
				return Ok;
			}),
			new Route("POST", "AddDestination", 0, c => Put(c, "Destinations", "ID", c.Json)),
			new Route("POST", "AddGroupTrackingActivity", 0, c =>
			{
				c.Store.Get("PupilGroups", "ID", (string)c.Json["GroupID"]);
				c.Store.Get("Destinations", "ID", (string)c.Json["DestinationID"]);
				return Put(c, "GroupTrackingActivity", "ActivityID", c.Json);
			}),

			// Scan codes (ScanInfo): one holder per code
			new Route("POST", "AddScanCode", 0, c => Put(c, "ScanCodes", "ScanID", c.Json)),
			new Route("GET", "IdentifyScanCode", 1, c => c.Store.Get("ScanCodes", "ScanID", c.Arg(0)).Data),
			new Route("DELETE", "DeleteScanCode", 1, c => Remove(c, "ScanCodes", "ScanID")),
		};

		/// <summary>Stores the record, replacing the one with its id; a blank id is given one, and the answer names it.</summary>
		internal static object Put(Call c, string table, string idField, JObject item)
		{
			if (string.IsNullOrEmpty((string)item[idField]))
				item[idField] = Guid.NewGuid().ToString();
			c.Store.Put(table, idField, item);
			return new Dictionary<string, string> { ["response"] = "OK", [idField] = (string)item[idField] };
		}

		/// <summary>Removes the record whose field equals the first path argument.</summary>
		internal static object Remove(Call c, string table, string field) => ManagementRoutes.Delete(c.Store, table, field, c.Arg(0));

		internal static void Touch(Call c, Row row, string table)
		{
			row.Updated = DateTime.Now;
			c.Store.Stamp(table);
		}

		/// <summary>Sets a field of the stored user named in the body; True/False/1/0 for a yes/no field.</summary>
		static object SetUserField(Call c, string field, string value)
		{
			var user = c.Store.Get("Users", "DBSID", (string)c.Json["DBSID"]);
			user.Data[field] = user.Data[field]?.Type == JTokenType.String
				? value : (JToken)(value == "1" || value.Equals("True", StringComparison.OrdinalIgnoreCase));
			Touch(c, user, "Users");
			return user.Data;
		}

		static object SignInVisitor(Call c)
		{
			var visitor = c.Json;
			var details = visitor["BasicDetails"] as JObject ?? throw new StandInException("SignInVisitor needs BasicDetails");
			details["LastActivity"] = "IN";
			details["LastActivityTime"] = DateTime.Now;
			if (string.IsNullOrEmpty((string)details["VisitorID"]))
				details["VisitorID"] = Guid.NewGuid().ToString();
			c.Store.Put("Visitors", "BasicDetails.VisitorID", visitor);
			return new Dictionary<string, string> { ["response"] = "OK", ["VisitorID"] = (string)details["VisitorID"] };
		}

		internal static object AddDBSRecord(Call c)
		{
			var basic = c.Json["BasicDetails"] as JObject ?? throw new StandInException("AddDBSRecord needs BasicDetails");
			var answer = (Dictionary<string, string>)Put(c, "DBS", "ID", basic);
			if (c.Json["UserInfo"] is JObject user)
			{
				user["DBSID"] = answer["ID"];
				Put(c, "Users", "DBSID", user);
			}
			return answer;
		}

		internal static object AddPupilEvents(Call c)
		{
			foreach (JObject ev in c.Body as JArray ?? throw new StandInException("AddPupilEvents needs a list of events"))
			{
				var pupil = c.Store.Get("Pupils", "PupilID", (string)ev["PupilID"]);
				pupil.Data["LastActivity"] = ev["EventType"];
				pupil.Data["LastActivityDate"] = ev["EventDateTime"];
				pupil.Data["LastActivityLocation"] = ev["LocID"];
				pupil.Updated = DateTime.Now;
				c.Store.Add("PupilEvent", ev, "Pupils");
			}
			return Ok;
		}
	}
}
