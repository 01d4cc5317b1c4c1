// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.ReportsDashboardsAndTrusts.cs and ClientFunctions.SystemErrorsReportsAndNotifications.cs build by hand
// (Dashboard group), one handler each, sharing the store. Dashboard widgets, layouts and system rules; groups of invitees
// taken off an event and clubs deleted with their members; QuickScan devices and the trust's scan codes; staff signed in
// and face data by day; processed system errors purged; scheduled reports, their history, favourite reports; notifications.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class DashboardRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
			// Widgets ({ID (int, given by the store), Name}), dashboard layouts ({ID, UserID, Layout}) and system rules ({ID, Name, Rule})
			new Route("POST", "AddWidget", 0, c => ManagementRoutes.Save(c.Store, "Widgets", "ID", c.Json, ManagementRoutes.NextNumber)),
			new Route("GET", "GetAllWidgets", 0, c => c.Store.All("Widgets")),
			new Route("DELETE", "DeleteWidget", 1, c => ManagementRoutes.Delete(c.Store, "Widgets", "ID", c.Arg(0))),
			// Guess: a layout names a widget by holding its ID as a whole word in its Layout text
			new Route("GET", "WidgetInUse", 1, c =>
			{
				c.Store.Get("Widgets", "ID", c.Arg(0));
				return c.Store.All("DashboardLayouts").Any(l => Regex.IsMatch((string)l["Layout"] ?? "", $@"\b{Regex.Escape(c.Arg(0))}\b"));
			}),
			new Route("POST", "AddDashboardLayout", 0, c => ManagementRoutes.Save(c.Store, "DashboardLayouts", "ID", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "GetDashboardLayouts", 0, c => c.Store.All("DashboardLayouts")),
			new Route("DELETE", "DeleteDashboardLayout", 1, c => ManagementRoutes.Delete(c.Store, "DashboardLayouts", "ID", c.Arg(0))),
			// The user's latest layout; null while the user has none
			new Route("GET", "GetDashboardLayoutByUserID", 1, c => c.Store.Where("DashboardLayouts", "UserID", c.Arg(0)).LastOrDefault()),
			new Route("POST", "AddSystemRule", 0, c => ManagementRoutes.Save(c.Store, "SystemRules", "ID", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "GetSystemRules", 0, c => c.Store.All("SystemRules")),
			new Route("DELETE", "DeleteSystemRule", 1, c => ManagementRoutes.Delete(c.Store, "SystemRules", "ID", c.Arg(0))),

			// Groups of invitees ({GroupID, GroupName}; members {GroupID, MemberID}), events' Members, clubs ({ID, Name}; members {ClubID, PupilID})
			new Route("GET", "GetGroups", 0, c => c.Store.All("Groups")),
			new Route("DELETE", "RemoveGroupMembersFromEvent", 2, RemoveGroupMembersFromEvent),
			new Route("DELETE", "DeleteClub", 1, c => ManagementRoutes.DeleteWith(c, "Clubs", "ID", "ClubMembers", "ClubID")),

			// QuickScan devices (QuickScanInfo, by HardwareId) and the trust's scan codes: those its sites synced to the hub (CentralScanCodes)
			new Route("POST", "UpdateQS", 0, UpdateQS),
			new Route("DELETE", "DeleteQuickScan", 1, c => ManagementRoutes.Delete(c.Store, "QuickScans", "HardwareId", c.Arg(0))),
			new Route("GET", "GetQuickScans", 0, c => c.Store.All("QuickScans")),
			new Route("GET", "GetTrustScanCodes", 0, c => c.Store.All("CentralScanCodes")),

			// Staff signed in (as GetDBSCurrentlySignedIn), face data ({UserID, Data, DateAdded}) added on the day, and system
			// errors processed before the time (when SetSystemErrorProcessed marked them) purged, answering how many
			new Route("GET", "GetSignedInPersonnel", 0, c => RecordRoutes.Answer(PeopleRoutes.All, "GetDBSCurrentlySignedIn", c)),
			new Route("GET", "GetFaceDataByDate", 1, c => c.Store.All("FaceData")
				.Where(f => Store.InRange(Store.DateOf(f, "DateAdded"), Store.DayStart(c.Arg(0)), Store.DayEnd(c.Arg(0))))),
			new Route("PUT", "PurgeSystemErrorsBefore", 1, c =>
			{
				var before = c.Date(0);
				var purged = c.Store.Table("SystemErrors").RemoveAll(r => Store.Flag(r.Data, "Actioned") && r.Updated < before);
				c.Store.Stamp("SystemErrors");
				return new Dictionary<string, string> { ["response"] = "OK", ["Purged"] = purged.ToString() };
			}),

			// Scheduled reports ({ID (int, given by the store), ReportID, Schedule}), their history ({ReportID, ScheduledID (0 when
			// run by hand), RunDate}) and users' favourites ({UserID, ReportID}), each of a held report
			new Route("POST", "AddScheduledReport", 0, c =>
			{
				c.Store.Get("Reports", "ID", (string)c.Json["ReportID"]);
				return ManagementRoutes.Save(c.Store, "ScheduledReports", "ID", c.Json, ManagementRoutes.NextNumber);
			}),
			new Route("GET", "GetScheduledReports", 0, c => c.Store.All("ScheduledReports")),
			new Route("DELETE", "DeleteScheduledReport", 1, c => ManagementRoutes.Delete(c.Store, "ScheduledReports", "ID", c.Arg(0))),
			new Route("POST", "AddReportHistory", 0, AddReportHistory),
			new Route("GET", "GetHistoryByReportId", 1, c => c.Store.Where("ReportHistory", "ReportID", c.Arg(0))),
			new Route("GET", "GetHistoryByScheduledID", 1, c => c.Store.Where("ReportHistory", "ScheduledID", c.Arg(0))),
			// AddFavouriteReport/{reportId}/{userId}, once; DeleteFavouriteReport/{userId}/{reportId}
			new Route("POST", "AddFavouriteReport", 2, c =>
			{
				c.Store.Get("Reports", "ID", c.Arg(0));
				if (Favourite(c.Store, c.Arg(1), c.Arg(0)) == null)
					c.Store.Add("FavouriteReports", new JObject { ["UserID"] = c.Arg(1), ["ReportID"] = c.Arg(0) });
				return SiteRoutes.Ok();
			}),
			new Route("DELETE", "DeleteFavouriteReport", 2, c =>
			{
				c.Store.Table("FavouriteReports").Remove(Favourite(c.Store, c.Arg(0), c.Arg(1)) ?? throw new StandInException($"Report {c.Arg(1)} is not a favourite of user {c.Arg(0)}"));
				c.Store.Stamp("FavouriteReports");
				return SiteRoutes.Ok();
			}),
			new Route("GET", "ListFavouriteReports", 1, c => c.Store.Where("FavouriteReports", "UserID", c.Arg(0)).Select(f => (string)f["ReportID"])),

			// Notifications ({ID, Name, Message}); one deleted goes with its history
			new Route("GET", "GetNotifications", 0, c => c.Store.All("Notifications")),
			new Route("DELETE", "DeleteNotification", 1, c => ManagementRoutes.DeleteWith(c, "Notifications", "ID", "NotificationHistory", "NotificationID")),
		};

		/// <summary>RemoveGroupMembersFromEvent/{groupId}/{eventId}: the group's members leave the event's Members; answers how many left.</summary>
		static object RemoveGroupMembersFromEvent(Call c)
		{
			var members = RecordRoutes.InGroup(c, "GroupMembers").Select(m => (string)m["MemberID"]).ToList();
			var ev = c.Store.Get("Events", "EventID", c.Arg(1));
			var leaving = (ev.Data["Members"] as JArray ?? new JArray()).Where(m => members.Contains((string)m)).ToList();
			leaving.ForEach(m => m.Remove());
			PeopleRoutes.Touch(c, ev, "Events");
			return new Dictionary<string, string> { ["response"] = "OK", ["Removed"] = leaving.Count.ToString() };
		}

		/// <summary>What is sent is merged into the device its HardwareId names. GallaLia's UpdateQS sends its own QuickScan
		/// class, which has no fields ({}), so it names no device and is answered 500.</summary>
		static object UpdateQS(Call c)
		{
			var device = c.Store.Get("QuickScans", "HardwareId", (string)c.Json["HardwareId"]
				?? throw new StandInException("UpdateQS names no device: GallaLia's QuickScan class has no fields, so it sends {}"));
			device.Data.Merge(c.Json);
			PeopleRoutes.Touch(c, device, "QuickScans");
			return SiteRoutes.Ok();
		}

		/// <summary>A run of a held report, and of a held scheduled report when it names one.</summary>
		static object AddReportHistory(Call c)
		{
			c.Store.Get("Reports", "ID", (string)c.Json["ReportID"]);
			if ((int?)c.Json["ScheduledID"] > 0)
				c.Store.Get("ScheduledReports", "ID", (string)c.Json["ScheduledID"]);
			c.Store.Add("ReportHistory", c.Json);
			return SiteRoutes.Ok();
		}

		static Row Favourite(Store store, string userId, string reportId) => store.Table("FavouriteReports")
			.FirstOrDefault(f => (string)f.Data["UserID"] == userId && (string)f.Data["ReportID"] == reportId);
	}
}
