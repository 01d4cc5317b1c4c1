// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.OrdersBadgesAndGuides.cs, .MessagesChangesAndAbsences.cs and .HolidaysDoorAccessAndSystem.cs build by hand
// (Orders group), one handler each, sharing the store.
// Orders, badge orders and saved badge orders, staff records for the trust, guides (seed.json) and phrases, HUD messages,
// user settings, departments' working hours and door access levels, absence types, MIS marks by date and form attendance.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class OrderRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
			// Orders ({ID, OrderDate, Details}), badge orders ({ID, BadgeType, DBSID, OrderDate}) of known staff records,
			// saved badge orders ({ID, Name}, keeping the badge orders held when saved, as BadgeOrders)
			new Route("POST", "AddOrder", 0, c => ManagementRoutes.Save(c.Store, "Orders", "ID", c.Json, ManagementRoutes.NewGuid)),
			new Route("DELETE", "DeleteOrder", 1, c => ManagementRoutes.Delete(c.Store, "Orders", "ID", c.Arg(0))),
			new Route("GET", "GetOrders", 0, c => c.Store.All("Orders")),
			new Route("POST", "AddBadgeOrder", 0, c =>
			{
				c.Store.Get("DBS", "ID", (string)c.Json["DBSID"]);
				return ManagementRoutes.Save(c.Store, "BadgeOrders", "ID", c.Json, ManagementRoutes.NewGuid);
			}),
			new Route("DELETE", "DeleteBadgeOrder", 1, c => ManagementRoutes.Delete(c.Store, "BadgeOrders", "ID", c.Arg(0))),
			new Route("GET", "GetBadgeOrders", 1, c => c.Store.Where("BadgeOrders", "BadgeType", c.Arg(0))),
			// Guess: a new order is a badge order (not yet stored, BadgeType "DBS") for each enabled staff record that has none
			new Route("GET", "NewDBSBadgeOrder", 0, c => c.Store.All("DBS").Where(d => (bool?)d["EnableRecord"] != false && !c.Store.Where("BadgeOrders", "DBSID", (string)d["ID"]).Any())
				.Select(d => new JObject { ["BadgeType"] = "DBS", ["DBSID"] = d["ID"], ["OrderDate"] = DateTime.Now })),
			new Route("POST", "AddSavedBadgeOrder", 0, c =>
			{
				c.Json["BadgeOrders"] = new JArray(c.Store.All("BadgeOrders").Select(o => o.DeepClone()));
				return ManagementRoutes.Save(c.Store, "SavedBadgeOrders", "ID", c.Json, ManagementRoutes.NewGuid);
			}),
			new Route("DELETE", "DeleteSavedBadgeOrder", 1, c => ManagementRoutes.Delete(c.Store, "SavedBadgeOrders", "ID", c.Arg(0))),
			new Route("GET", "GetSavedBadgeOrders", 0, c => c.Store.All("SavedBadgeOrders").Select(s => ManagementRoutes.Without(s, "BadgeOrders"))),
			new Route("POST", "GetSavedBadgeOrder", 1, c => c.Store.Get("SavedBadgeOrders", "ID", c.Arg(0)).Data["BadgeOrders"]),

			// Staff records for the trust, and when the trusts were last written (MinValue before)
			new Route("GET", "GetPersonnelRecordForTrust", 1, c => c.Store.Get("DBS", "ID", c.Arg(0)).Data),
			new Route("GET", "GetLastTrustUpdate", 0, c => c.Store.LastUpdate("Trusts")),

			// Guides ({ID, Name, Content}, seeded): listed without their content, one answered as its content;
			// the phrases of the translations held
			new Route("GET", "GetGuideList", 0, c => c.Store.All("Guides").Select(g => ManagementRoutes.Without(g, "Content"))),
			new Route("POST", "GetGuide", 1, c => (string)c.Store.Get("Guides", "ID", c.Arg(0)).Data["Content"]),
			new Route("GET", "GetUniquePhrases", 0, c => c.Store.All("Translations").Select(t => (string)t["Phrase"]).Distinct()),

			// HUD messages ({ID, Message, MessageDate}, dated now when sent without a date): new ones are those stored since the
			// same token last checked (HUDChecks, by Token); guess: recent ones are those dated within the last day
			new Route("POST", "AddHUDMessage", 0, c =>
			{
				if ((Store.DateOf(c.Json, "MessageDate") ?? default).Year == 1)
					c.Json["MessageDate"] = DateTime.Now;
				return ManagementRoutes.Save(c.Store, "HUDMessages", "ID", c.Json, ManagementRoutes.NewGuid);
			}),
			new Route("GET", "CheckNewHUDMessages", 0, CheckNewHUDMessages),
			new Route("GET", "GetRecentHUDMessages", 0, c => c.Store.All("HUDMessages").Where(m => Store.DateOf(m, "MessageDate") >= DateTime.Now.AddDays(-1))),

			// User settings ({UserID, SettingName, SettingValue}): one value per user and name
			new Route("POST", "SetUserSetting", 0, c =>
			{
				c.Store.Table("UserSettings").RemoveAll(r => string.Equals((string)r.Data["UserID"], (string)c.Json["UserID"], StringComparison.OrdinalIgnoreCase) && (string)r.Data["SettingName"] == (string)c.Json["SettingName"]);
				c.Store.Add("UserSettings", c.Json);
				return new Dictionary<string, string> { ["success"] = "True" };
			}),
			new Route("GET", "GetUserSettings", 1, c => c.Store.Where("UserSettings", "UserID", c.Arg(0))),

			// Departments' working hours ({DBSID: the department's ID, Day, StartTime, EndTime}: one a day, deleted by department),
			// door access levels of departments ({NorleTraDepartment, a, DoorAccessAccessLevel}: one a department), absence types
			new Route("POST", "AddWorkingHours", 0, AddWorkingHours),
			new Route("DELETE", "DeleteWorkingHours", 1, c => ManagementRoutes.RemoveAll(c.Store, "WorkingHours", h => (string)h["DBSID"] == c.Arg(0), "department " + c.Arg(0))),
			new Route("GET", "ListWorkingHours", 1, c => c.Store.Where("WorkingHours", "DBSID", c.Arg(0))),
			new Route("POST", "AddDoorAccessDepartments", 0, c =>
			{
				c.Store.Get("Departments", "ID", (string)c.Json["NorleTraDepartment"]);
				return ManagementRoutes.Save(c.Store, "DoorAccessDepartments", "NorleTraDepartment", c.Json, null);
			}),
			new Route("GET", "GetDoorAccessDepartments", 0, c => c.Store.All("DoorAccessDepartments")),
			new Route("DELETE", "DeleteDoorAccessDepartments", 1, c => ManagementRoutes.Delete(c.Store, "DoorAccessDepartments", "NorleTraDepartment", c.Arg(0))),
			new Route("DELETE", "DeleteAbsenceType", 1, c => ManagementRoutes.Delete(c.Store, "AbsenceTypes", "ID", c.Arg(0))),

			// MIS marks of the day; form attendance: the class session marks held, MISID the pupil's PersonID
			new Route("GET", "GetExternalMarksByDate", 1, c => c.Store.All("ExternalMarks").Where(m => Store.InRange(Store.DateOf(m, "MarkDate"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(0))))),
			new Route("GET", "GetEntireAttendance", 0, c => c.Store.All("ClassMarkSessionMarks").Select(m => new JObject
			{
				["PupilID"] = m["PupilID"], ["MISID"] = c.Store.Find("Pupils", "PupilID", (string)m["PupilID"])?.Data["PersonID"], ["Session"] = m["Session"], ["Mark"] = m["Mark"],
			})),
		};

		/// <summary>The HUD messages stored since this token last checked (all of them at its first check).</summary>
		static object CheckNewHUDMessages(Call c)
		{
			var since = c.Store.Find("HUDChecks", "Token", c.Token)?.Updated ?? DateTime.MinValue;
			var fresh = c.Store.Table("HUDMessages").Where(r => r.Updated > since).Select(r => r.Data).ToList();
			ManagementRoutes.Save(c.Store, "HUDChecks", "Token", new JObject { ["Token"] = c.Token }, null);
			return fresh;
		}

		/// <summary>Each day's hours of a known department replace those held for that department and day.</summary>
		static object AddWorkingHours(Call c)
		{
			var hours = c.Array.Cast<JObject>().ToList();
			hours.ForEach(h => c.Store.Get("Departments", "ID", (string)h["DBSID"]));
			foreach (var h in hours)
			{
				c.Store.Table("WorkingHours").RemoveAll(r => (string)r.Data["DBSID"] == (string)h["DBSID"] && (int)r.Data["Day"] == (int)h["Day"]);
				c.Store.Add("WorkingHours", h);
			}
			return SiteRoutes.Ok();
		}
	}
}
