// Stand-in for the NorletraCore API: the routes of GallaLia's ClientFunctions.StaffRecordsPrebooksAndEvents.cs, .PupilsAndCustomQuestions.cs and .SitesScanCodesAndStaffEvents.cs (Records group), one handler each, sharing the store.
// Staff records and events in bulk, staff photos, visitors' signatures, face data, event groups, attendees and
// questions, prebooked visitors' first sign-in and images, pupil events, custom questions, sites, scan codes
// in bulk, and the clock. A record in a bulk route goes through the single route's handler (With).
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class RecordRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };

		/// <summary>Sign-in and sign-out times: staff, pupils, prebooked visitors, visitors.</summary>
		static readonly (string Table, string Field)[] ActivityTimes =
			{ ("DBSEvents", "EventDateTime"), ("PupilEvent", "EventDateTime"), ("PrebookActivity", "ActionDateTime"), ("Visitors", "BasicDetails.LastActivityTime") };

		public static readonly List<Route> All = new List<Route>
		{
			// Staff (DBS) records and events in bulk; CSV importers ({ImportType, Details}, importer?importType= with the details as body too)
			new Route("PUT", "AddDBSRecords", 0, c => ForEach(c, r => PeopleRoutes.AddDBSRecord(With(c, r)), true)),
			new Route("PUT", "AddDBSRecordsSentFromCentralAsync", 0, c => ForEach(c, r => PeopleRoutes.AddDBSRecord(With(c, r)), true)),
			new Route("POST", "AddPersonnelRecords", 0, c => ForEach(c, r => PeopleRoutes.AddDBSRecord(With(c, r)), Ok)),
			new Route("POST", "FastAddDBSEvents", 0, c => ForEach(c, e => Routes.AddDBSEvent(With(c, e)), Ok)),
			new Route("POST", "importer", 0, c =>
			{
				ManagementRoutes.Save(c.Store, "Importers", "ImportType", new JObject { ["ImportType"] = c.Query["importType"], ["Details"] = c.Body }, null);
				return true;
			}),
			// AddDBSEvent/{override}: without the override, an event repeating the staff member's last activity is not stored
			new Route("POST", "AddDBSEvent", 1, c => c.Bool(0) || (string)c.Store.Get("DBS", "ID", (string)c.Json["DBSID"]).Data["LastActivity"] != (string)c.Json["EventType"]
				? Routes.AddDBSEvent(c) : new Dictionary<string, string> { ["response"] = "Already " + c.Json["EventType"] }),
			new Route("GET", "CheckDBSEventStatus", 1, c => Last(c.Store.Get("DBS", "ID", c.Arg(0)).Data, "LastActivity", "LastActivityDate", "LastEventLocation")),
			// GetDBSEventsModern with [dbsId, from, to] as body: GetDBSEvents without images
			new Route("PUT", "GetDBSEventsModern", 0, c => Answer(Routes.All, "GetDBSEvents", With(c, null, c.Ids.Concat(new[] { "False" }).ToArray()))),
			// Staff photos ({DBSID, Image, TakePhoto} in DBSImages): a base64 string, "" when none is held
			new Route("GET", "GetDBSImage", 1, c =>
			{
				c.Store.Get("DBS", "ID", c.Arg(0));
				return (string)c.Store.Find("DBSImages", "DBSID", c.Arg(0))?.Data["Image"] ?? "";
			}),
			new Route("POST", "ReplaceDBSImage", 1, c => ReplaceDBSImage(c, null)),
			new Route("POST", "ReplaceDBSImageCore", 2, c => ReplaceDBSImage(c, c.Bool(1))),

			// Visitors: signatures ({ID, Signature} in VisitorSignatures; null when none is held), photos, quick-pick consent, last activity
			new Route("POST", "AddVisitorSignature", 2, c =>
			{
				c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0));
				return ManagementRoutes.Save(c.Store, "VisitorSignatures", "ID", new JObject { ["ID"] = c.Arg(0), ["Signature"] = c.Arg(1) }, null);
			}),
			new Route("GET", "GetVisitorSignature", 1, c =>
			{
				c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0));
				return new Dictionary<string, string>(Ok) { ["Signature"] = (string)c.Store.Find("VisitorSignatures", "ID", c.Arg(0))?.Data["Signature"] };
			}),
			new Route("POST", "GetVisitorSignatures", 0, c => c.Ids.Select(id => c.Store.Find("VisitorSignatures", "ID", id)?.Data).Where(s => s != null)),
			new Route("DELETE", "DeleteVisitorSignature", 1, c => ManagementRoutes.Delete(c.Store, "VisitorSignatures", "ID", c.Arg(0))),
			new Route("DELETE", "DeleteVisitorPhoto", 1, c => ManagementRoutes.Delete(c.Store, "VisitorPhotos", "VisitorID", c.Arg(0))),
			// Visitors/TurnOffVisitorQuickPickConsent/{visitorId}: the visitor's QuickPickConsent becomes false
			new Route("PUT", "Visitors", 2, c =>
			{
				ManagementRoutes.Mark(c.Store, ManagementRoutes.Part(c, "TurnOffVisitorQuickPickConsent", "Visitors"), "BasicDetails.VisitorID", c.Arg(1), "QuickPickConsent", false);
				return true;
			}),
			new Route("GET", "GetLastVisitorActivity", 1, c => Last((JObject)c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0)).Data["BasicDetails"], "LastActivity", "LastActivityTime", "LastLocation")),
			// GetActivityStatus/{from}/{to}: "Active" when anyone signed in or out within the days, else "Inactive"
			new Route("GET", "GetActivityStatus", 2, c => new JObject
			{
				["Status"] = ActivityTimes.Any(t => c.Store.All(t.Table).Any(r => Store.InRange(Store.DateOf(r, t.Field), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))) ? "Active" : "Inactive",
			}),

			// Face data ({UserID, Data, DateAdded}): an equal sample of the same user replaces the one held
			new Route("POST", "AddFaceData", 0, AddFaceData),
			new Route("GET", "GetAllFaceData", 1, c => c.Store.All("FaceData").Where(f => Store.DateOf(f, "DateAdded") >= Store.DayStart(c.Arg(0)))),

			// Groups of invitees ({GroupID, GroupName}; members {GroupID, MemberID}); an event names its group by GroupID
			new Route("POST", "AddGroup", 0, c => SiteRoutes.Put(c, "Groups", "GroupID")),
			new Route("POST", "AddGroupMember", 0, c => { AddGroupMember(c.Store, c.Json); return Ok; }),
			new Route("POST", "AddGroupMembers", 0, c => ForEach(c, m => AddGroupMember(c.Store, m), Ok)),
			new Route("GET", "GetGroupMembers", 1, c => InGroup(c, "GroupMembers")),
			new Route("GET", "GetEventsByGroup", 1, c => InGroup(c, "Events")),

			// Events' questions and attendees (the prebooks in the event's Members; present while their last action is IN)
			new Route("GET", "GetEventQuestions", 1, c => c.Store.Get("Events", "EventID", c.Arg(0)).Data["Questions"] ?? new JArray()),
			new Route("GET", "GetEventAttendee", 3, c => Extended(c, c.Store.Get("Prebooked", "PreBookedID", c.Arg(0)).Data, c.Bool(1), c.Bool(2))),
			new Route("POST", "GetEVentAttendeesByEventIDs", 2, c => c.Ids.SelectMany(id => Members(c, id)).Select(p => Extended(c, p, c.Bool(0), c.Bool(1))).ToList()),
			new Route("GET", "CountEventAttendeesPresent", 1, c => Members(c, c.Arg(0)).Count(p => (string)Activity(c, p).LastOrDefault()?["Action"] == "IN")),
			new Route("GET", "WasEventAttended", 1, c => Members(c, c.Arg(0)).Any(p => Activity(c, p).Any(a => (string)a["Action"] == "IN"))),
			new Route("POST", "AddUnbookedAttendee", 0, AddUnbookedAttendee),
			// isBadgeInUse/{fileId}: a stored file that an event names as its BadgeID
			new Route("GET", "isBadgeInUse", 1, c =>
			{
				c.Store.Get("Files", "FileID", c.Arg(0));
				return c.Store.Where("Events", "BadgeID", c.Arg(0)).Any();
			}),
			new Route("GET", "GetFileByHash", 2, c =>
			{
				var file = c.Store.Get("Files", "FileHash", c.Arg(0)).Data;
				return c.Bool(1) ? file : ManagementRoutes.Without(file, "Content");
			}),

			// Prebooked visitors: first sign-in (an IN now when no activity is sent), answers, images ({PreBookedID, Image} in PrebookImages)
			new Route("POST", "SignInPrebookedFirstTime", 0, SignInPrebookedFirstTime),
			new Route("GET", "GetPrebookQuestionsById", 1, c => Extended(c, c.Store.Get("Prebooked", "PreBookedID", c.Arg(0)).Data, false, true)),
			new Route("GET", "GetPrebookedVisitorsImg", 6, c => ((IEnumerable<JObject>)Answer(Routes.All, "GetPrebookedVisitors", c)).Select(p =>
			{
				p["Image"] = c.Store.Find("PrebookImages", "PreBookedID", (string)p.SelectToken("BasicDetails.PreBookedID"))?.Data["Image"];
				return p;
			})),

			// Pupils: one event, autocodes, last activity, events a page at a time (pages from 1), the last group-trip event
			new Route("POST", "AddPupilEvent", 0, c => PeopleRoutes.AddPupilEvents(With(c, new JArray(c.Json)))),
			new Route("POST", "UpdateAutocodeByPupilId", 0, c => ForEach(c, u => ManagementRoutes.Mark(c.Store, "Pupils", "PupilID", (string)u["PupilID"], "Autocode", u["Autocode"]), Ok)),
			new Route("POST", "CheckPupilEventStatus", 1, c => Last(c.Store.Get("Pupils", "PupilID", c.Arg(0)).Data, "LastActivity", "LastActivityDate", "LastActivityLocation")),
			new Route("GET", "LastPupilTableUpdate", 0, c => c.Store.LastUpdate("Pupils")),
			new Route("GET", "GetAllPupilEventsPaginated", 5, c => c.Store.All("PupilEvent")
				.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(1))))
				.OrderBy(e => Store.DateOf(e, "EventDateTime"))
				.Skip(Math.Max(int.Parse(c.Arg(3)) - 1, 0) * int.Parse(c.Arg(4))).Take(int.Parse(c.Arg(4)))
				.Select(e => c.Bool(2) ? e : Store.WithoutImages(e))),
			new Route("GET", "LastPupilGroupEvent", 1, c =>
			{
				c.Store.Get("Pupils", "PupilID", c.Arg(0));
				return c.Store.Where("PupilEvent", "PupilID", c.Arg(0)).Where(e => !string.IsNullOrEmpty((string)e["GroupTrackingID"]))
					.OrderBy(e => Store.DateOf(e, "EventDateTime")).LastOrDefault();
			}),

			// Custom questions ({QuestionID, Question, ...}, seeded), sites ({SiteID, Name, AuthKey}, seeded) and the clock
			new Route("GET", "GetCustomQuestion", 1, c => c.Store.Get("CustomQuestions", "QuestionID", c.Arg(0)).Data),
			new Route("GET", "GetSite", 1, c => ManagementRoutes.Without(c.Store.Get("Sites", "SiteID", c.Arg(0)).Data, "AuthKey")),
			new Route("GET", "GetSiteName", 1, c => (string)c.Store.Get("Sites", "AuthKey", c.Arg(0)).Data["Name"]),
			new Route("GET", "CurrentDateTime", 0, c => DateTime.Now),

			// Scan codes in bulk, a held code rewritten, a core's code (with UpdateOnSI it replaces the codes its holder has)
			new Route("PUT", "AddScancodes", 0, c => ForEach(c, s => PeopleRoutes.Put(c, "ScanCodes", "ScanID", s), true)),
			new Route("POST", "UpdateScanType", 0, c =>
			{
				c.Store.Get("ScanCodes", "ScanID", (string)c.Json["ScanID"]);
				PeopleRoutes.Put(c, "ScanCodes", "ScanID", c.Json);
				return true;
			}),
			new Route("POST", "AddScancodeCore", 1, c =>
			{
				if (c.Bool(0))
					c.Store.Table("ScanCodes").RemoveAll(r => (string)r.Data["SystemID"] == (string)c.Json["SystemID"]);
				return PeopleRoutes.Put(c, "ScanCodes", "ScanID", c.Json);
			}),
		};

		/// <summary>The same call with another body (and path arguments), to hand one record to another route's handler.</summary>
		static Call With(Call c, JToken body, params string[] args) =>
			new Call { Args = args.Length > 0 ? args : c.Args, Query = c.Query, Token = c.Token, Body = body, Store = c.Store, Request = c.Request };

		/// <summary>The answer of a route of the table, with this call's argument count, to the call.</summary>
		internal static object Answer(List<Route> table, string name, Call c) => table.Single(r => r.Name == name && r.ArgCount == c.Args.Length).Handler(c);

		/// <summary>Runs the action on each record of the body's array, then gives the answer.</summary>
		static object ForEach(Call c, Action<JObject> action, object answer)
		{
			SiteRoutes.Each(c, action);
			return answer;
		}

		/// <summary>The record's last-activity fields as text, after "response": "OK".</summary>
		static Dictionary<string, string> Last(JObject item, params string[] fields)
		{
			var answer = new Dictionary<string, string>(Ok);
			foreach (var field in fields)
				answer[field] = (string)item[field];
			return answer;
		}

		static object ReplaceDBSImage(Call c, bool? takePhoto)
		{
			var record = c.Store.Get("DBS", "ID", c.Arg(0));
			var image = new JObject { ["DBSID"] = c.Arg(0), ["Image"] = c.Body };
			if (takePhoto.HasValue)
				image["TakePhoto"] = takePhoto.Value;
			PeopleRoutes.Touch(c, record, "DBS");
			return ManagementRoutes.Save(c.Store, "DBSImages", "DBSID", image, null);
		}

		static object AddFaceData(Call c)
		{
			var face = c.Json;
			if ((Store.DateOf(face, "DateAdded") ?? default).Year == 1)
				face["DateAdded"] = DateTime.Now;
			c.Store.Table("FaceData").RemoveAll(r => (string)r.Data["UserID"] == (string)face["UserID"] && (string)r.Data["Data"] == (string)face["Data"]);
			c.Store.Add("FaceData", face);
			return new Dictionary<string, string> { ["response"] = "OK", ["UserID"] = (string)face["UserID"] };
		}

		static void AddGroupMember(Store store, JObject member)
		{
			store.Get("Groups", "GroupID", (string)member["GroupID"]);
			if (!store.Where("GroupMembers", "GroupID", (string)member["GroupID"]).Any(m => (string)m["MemberID"] == (string)member["MemberID"]))
				store.Add("GroupMembers", member, "Groups");
		}

		/// <summary>A known group's rows of the table.</summary>
		internal static IEnumerable<JObject> InGroup(Call c, string table)
		{
			c.Store.Get("Groups", "GroupID", c.Arg(0));
			return c.Store.Where(table, "GroupID", c.Arg(0)).ToList();
		}

		/// <summary>The prebooks that are members of a known event.</summary>
		static IEnumerable<JObject> Members(Call c, string eventId) =>
			((JArray)c.Store.Get("Events", "EventID", eventId).Data["Members"] ?? new JArray())
				.Select(id => c.Store.Find("Prebooked", "PreBookedID", (string)id)?.Data).Where(p => p != null).ToList();

		/// <summary>A prebook's actions, oldest first.</summary>
		static IEnumerable<JObject> Activity(Call c, JObject prebook) =>
			c.Store.Where("PrebookActivity", "PreBookedID", (string)prebook["PreBookedID"]).OrderBy(a => Store.DateOf(a, "ActionDateTime"));

		static JObject Extended(Call c, JObject prebook, bool activity, bool answers) => new JObject
		{
			["BasicDetails"] = prebook.DeepClone(),
			["Activity"] = activity ? new JArray(Activity(c, prebook)) : null,
			["Answers"] = answers ? new JArray(c.Store.Where("PrebookAnswers", "PreBookedID", (string)prebook["PreBookedID"])) : null,
		};

		/// <summary>Stores an ExtendedPrebookDetails: the prebook, its activity and answers (given its PreBookedID) and its image.</summary>
		static Dictionary<string, string> SavePrebook(Call c)
		{
			var basic = c.Json["BasicDetails"] as JObject ?? throw new StandInException("The prebook has no BasicDetails");
			var id = SiteRoutes.Upsert(c.Store, "Prebooked", "PreBookedID", basic);
			foreach (var (key, table) in new[] { ("Activity", "PrebookActivity"), ("Answers", "PrebookAnswers") })
				foreach (JObject row in c.Json[key] as JArray ?? new JArray())
				{
					row["PreBookedID"] = id;
					c.Store.Add(table, row, "Prebooked");
				}
			if (!string.IsNullOrEmpty((string)c.Json["Image"]))
				ManagementRoutes.Save(c.Store, "PrebookImages", "PreBookedID", new JObject { ["PreBookedID"] = id, ["Image"] = c.Json["Image"] }, null);
			return new Dictionary<string, string> { ["response"] = "OK", ["PreBookedID"] = id };
		}

		/// <summary>A walk-in to an existing event (by EventName): stored as a prebook and made a member of the event.</summary>
		static object AddUnbookedAttendee(Call c)
		{
			c.Store.Get("Events", "EventName", (string)c.Json.SelectToken("BasicDetails.EventName"));
			var answer = SavePrebook(c);
			SiteRoutes.AddEventVisitors(With(c, new JArray(c.Json["BasicDetails"])));
			return answer;
		}

		static object SignInPrebookedFirstTime(Call c)
		{
			c.Store.Get("Prebooked", "PreBookedID", (string)c.Json.SelectToken("BasicDetails.PreBookedID"));
			if (!(c.Json["Activity"] is JArray activity) || activity.Count == 0)
				c.Json["Activity"] = new JArray(new JObject { ["Action"] = "IN", ["ActionDateTime"] = DateTime.Now, ["Location"] = c.Json.SelectToken("BasicDetails.LastLocation") });
			return SavePrebook(c);
		}
	}
}
