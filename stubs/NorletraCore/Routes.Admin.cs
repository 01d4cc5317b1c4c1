// Stand-in for the NorletraCore API: the routes of GallaLia's ClientFunctions partial files after .ReportsDashboardsAndTrusts.cs (errors, clubs, groups, orders, messages, door access), AssetFunctions and Checkpoint
// (Admin group), one handler each, sharing the store. Files, club members, visitor lists, languages, recurring
// events, trip summaries, staff events by kind, assets, checkpoint actions and the system's plain answers:
// files below the stand-in's working directory, its start time, the licences and settings it holds, and a
// small list in seed.json in place of Companies House.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class AdminRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };

		public static readonly List<Route> All = new List<Route>
		{
			// Files by name, system errors' images
			new Route("GET", "GetFileByName", 2, c => c.Store.Where("Files", "Filename", c.Arg(0)).Where(f => (string)f["UsedBy"] == c.Arg(1))),
			new Route("GET", "GetErrorImage", 1, c => (string)c.Store.Get("SystemErrors", "ID", c.Arg(0)).Data["Image"]),

			// Recurring club members ({ClubID, PupilID}), recurring events ({ID, StartDate, ...}) and languages ({ID, Name, Enabled})
			new Route("POST", "AddClubMember", 0, AddClubMember),
			new Route("GET", "ListClubMembers", 1, c => { c.Store.Get("Clubs", "ID", c.Arg(0)); return c.Store.Where("ClubMembers", "ClubID", c.Arg(0)); }),
			new Route("POST", "AddRecurringEvent", 0, c => ManagementRoutes.Save(c.Store, "RecurringEvents", "ID", c.Json, ManagementRoutes.NewGuid)),
			// An unknown id answers null, as GallaLia's GetRecurringEvent expects
			new Route("GET", "GetRecurringEvent", 1, c => c.Store.Find("RecurringEvents", "ID", c.Arg(0))?.Data),
			new Route("GET", "GetRecurringEvents", 0, c => c.Store.All("RecurringEvents")),
			new Route("GET", "GetLanguages", 1, c => c.Store.All("Languages").Where(l => c.Bool(0) || Store.Flag(l, "Enabled"))),
			new Route("GET", "SetLanguageInUse", 2, c => ManagementRoutes.Mark(c.Store, "Languages", "ID", c.Arg(0), "Enabled", c.Bool(1))),

			// Trips: each pupil's last event in a group tracking activity (PupilEvent rows with its GroupTrackingID)
			new Route("GET", "PupilGroupActivityStatusSummary", 1, c =>
			{
				c.Store.Get("GroupTrackingActivity", "ActivityID", c.Arg(0));
				return LastTripEvents(c.Store, c.Arg(0)).ToDictionary(p => p.Key, p => Store.DateOf(p.Value, "EventDateTime"));
			}),
			// Activities running today, with how many of their pupils were last signed out and in
			new Route("GET", "TodaysGroupTrackingSummary", 0, c => c.Store.All("GroupTrackingActivity")
				.Where(a => Store.DateOf(a, "StartDateTime")?.Date <= DateTime.Today && (Store.DateOf(a, "EndDateTime") ?? Store.DateOf(a, "StartDateTime"))?.Date >= DateTime.Today)
				.Select(a => TrackingSummary(c.Store, a))),

			// Visitors active within the range: their companies, and their names with companies for the quick pick
			new Route("GET", "GetVisitorCompanyList", 2, c => VisitorsBetween(c).Select(v => (string)v["CompanyName"]).Where(n => !string.IsNullOrEmpty(n)).Distinct().OrderBy(n => n)),
			new Route("GET", "GetVisitorNameList", 2, c => VisitorsBetween(c)
				.Select(v => new { VisitorName = (string)v["VisitorName"], CompanyName = (string)v["CompanyName"] }).Distinct().OrderBy(v => v.VisitorName)),
			new Route("PUT", "Visitors", 1, UpdateVisitorFeedback),

			// Staff records and their events: GetAllDbsEvents/{from}/{to}/{staff}/{nonStaff}/{images}/{central}, where
			// central adds the events of other sites (those with a Site other than the empty one)
			new Route("GET", "GetAllDbsEvents", 6, c => c.Store.All("DBSEvents")
				.Where(e => Store.InRange(Store.DateOf(e, "EventDateTime"), c.Date(0), c.Date(1)))
				.Where(e => (bool?)c.Store.Find("DBS", "ID", (string)e["DBSID"])?.Data["MemberOfStaff"] == true ? c.Bool(2) : c.Bool(3))
				.Where(e => c.Bool(5) || string.IsNullOrEmpty((string)e["Site"]) || (string)e["Site"] == Guid.Empty.ToString())
				.Select(e => c.Bool(4) ? e : Store.WithoutImages(e))),
			new Route("GET", "GetDBSEvents", 3, Routes.DBSEvents),
			new Route("PUT", "UpdateEvacAssistForDBSRecord", 2, c =>
			{
				ManagementRoutes.Mark(c.Store, "DBS", "ID", c.Arg(0), "EvacAssistance", c.Bool(1));
				return true;
			}),
			new Route("DELETE", "DeleteHolidayAllowance", 1, c => ManagementRoutes.Delete(c.Store, "HolidayAllowances", "DBSID", c.Arg(0))),
			new Route("GET", "CheckIfScancodeExistsByScanId", 1, c => c.Store.Find("ScanCodes", "ScanID", c.Arg(0)) != null),

			// Assets ({Id, ..., OwnerId, OwnerName, Photo: {Photo}, Bookable}), listed without their photos; an owner is a staff record
			new Route("GET", "GetBookableAssets", 0, c => c.Store.All("Assets").Where(a => Store.Flag(a, "Bookable")).Select(a => ManagementRoutes.Without(a, "Photo"))),
			new Route("GET", "GetAssetPhoto", 1, c => c.Store.Get("Assets", "Id", c.Arg(0)).Data["Photo"]),
			new Route("PUT", "UpdateAsset", 2, UpdateAsset),
			new Route("PUT", "UpdateAsset", 3, UpdateAsset),

			// Checkpoint actions ({ActionId, ActionName, ActionType, ActionData}), their types (seed: {ActionType (int), Name})
			// and devices associated by the PIN they show
			new Route("POST", "checkpoint", 1, c => ManagementRoutes.Save(c.Store, ManagementRoutes.Part(c, "action", "CheckpointActions"), "ActionId", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "checkpoint", 2, SiteRoutes.Sub(
				("action", c => c.Store.Get("CheckpointActions", "ActionId", c.Arg(1)).Data),
				("actiontypes", c => c.Arg(1) == "lookup" ? c.Store.All("CheckpointActionTypes").ToDictionary(t => (int)t["ActionType"], t => (string)t["Name"])
					: throw new StandInException("No route checkpoint/actiontypes/" + c.Arg(1))))),
			new Route("POST", "checkpoint", 3, AssociateDevice),

			// Licences and settings held; the MIS; columns as the longest value a table holds in that field
			new Route("GET", "IsNorletraOne", 0, c => c.Store.All("Licences").Any(l => (string)l["Description"] == "NorleTra One" && !(Store.DateOf(l, "ExpiryDate") < DateTime.Now))),
			new Route("GET", "MIS", 1, SimsConnectorVersion),
			new Route("GET", "GetDMMealTypes", 0, c => c.Store.All("DMMealTypes")),
			new Route("GET", "GetColLength", 2, ColumnLength),

			// System: start time, refresh backups recorded, Companies House from the seed's list (as JSON text)
			new Route("GET", "GetDatastoreLastStartUp", 0, c => Process.GetCurrentProcess().StartTime),
			new Route("POST", "SystemRefreshBackupCompleted", 1, c =>
			{
				var at = DateTime.Now;
				c.Store.Add("SystemRefreshes", new JObject { ["RefreshID"] = c.Arg(0), ["BackupCompleted"] = at });
				return $"Backup for refresh {c.Arg(0)} completed at {at:yyyy-MM-dd HH:mm:ss}";
			}),
			new Route("POST", "SearchCompaniesHouse", 1, c => JsonConvert.SerializeObject(c.Store.All("CompaniesHouse")
				.Where(k => ((string)k["CompanyName"]).IndexOf(c.Arg(0), StringComparison.OrdinalIgnoreCase) >= 0))),

			// Files below the working directory: bitmaps written and deleted there, and Applications/{app}/ listed
			// (relative name: MD5) or returned (relative name: Base64 content)
			new Route("POST", "ExportBitmapToFilePath", 0, ExportBitmap),
			new Route("DELETE", "DeleteFileAtPath", 0, c =>
			{
				var path = BelowHere((string)c.Body);
				if (!File.Exists(path))
					throw new StandInException($"No file at '{c.Body}'");
				File.Delete(path);
				return Ok;
			}),
			new Route("GET", "ReturnAppFileList", 1, c => AppFiles(c, data => BitConverter.ToString(MD5.Create().ComputeHash(data)).Replace("-", ""))),
			new Route("GET", "ReturnApplicationFiles", 1, c => AppFiles(c, Convert.ToBase64String)),
		};

		/// <summary>A pupil of a known club, once.</summary>
		static object AddClubMember(Call c)
		{
			c.Store.Get("Clubs", "ID", (string)c.Json["ClubID"]);
			c.Store.Get("Pupils", "PupilID", (string)c.Json["PupilID"]);
			if (!c.Store.Where("ClubMembers", "ClubID", (string)c.Json["ClubID"]).Any(m => (string)m["PupilID"] == (string)c.Json["PupilID"]))
				c.Store.Add("ClubMembers", c.Json, "Clubs");
			return Ok;
		}

		/// <summary>Each pupil's latest event in the group tracking activity.</summary>
		static Dictionary<string, JObject> LastTripEvents(Store store, string activityId) => store.Where("PupilEvent", "GroupTrackingID", activityId)
			.GroupBy(e => (string)e["PupilID"]).ToDictionary(g => g.Key, g => g.OrderBy(e => Store.DateOf(e, "EventDateTime")).Last());

		static JObject TrackingSummary(Store store, JObject activity)
		{
			var last = LastTripEvents(store, (string)activity["ActivityID"]).Values;
			return new JObject
			{
				["ActivityID"] = activity["ActivityID"],
				["ActivityName"] = activity["ActivityName"],
				["SignedOut"] = last.Count(e => (string)e["EventType"] == "OUT"),
				["SignedIn"] = last.Count(e => (string)e["EventType"] == "IN"),
			};
		}

		static IEnumerable<JObject> VisitorsBetween(Call c) => c.Store.All("Visitors").Select(v => (JObject)v["BasicDetails"])
			.Where(v => Store.InRange(Store.DateOf(v, "LastActivityTime"), c.Date(0), c.Date(1)));

		/// <summary>Visitors/UpdateVisitorFeedbackDetails: the details the visitor gave replace the held ones; its activity stays.</summary>
		static object UpdateVisitorFeedback(Call c)
		{
			var row = c.Store.Get(ManagementRoutes.Part(c, "UpdateVisitorFeedbackDetails", "Visitors"), "BasicDetails.VisitorID", (string)c.Json["VisitorID"]);
			foreach (var field in new[] { "VisitorName", "CompanyName", "VehicleReg", "Visiting", "EvacAssistance" })
				if (c.Json[field] != null && c.Json[field].Type != JTokenType.Null)
					row.Data["BasicDetails"][field] = c.Json[field];
			row.Updated = DateTime.Now;
			c.Store.Stamp("Visitors");
			return true;
		}

		/// <summary>UpdateAsset/{assetId}/{ownerId}[/{locationId}]: the owner's name from its staff record; the stand-in
		/// holds no register of locations, so a moved asset's LocationName is cleared.</summary>
		static object UpdateAsset(Call c)
		{
			var asset = c.Store.Get("Assets", "Id", c.Arg(0));
			var owner = c.Store.Get("DBS", "ID", c.Arg(1)).Data;
			asset.Data["OwnerId"] = c.Arg(1);
			asset.Data["OwnerName"] = $"{owner["FirstName"]} {owner["Surname"]}";
			if (c.Args.Length > 2)
			{
				asset.Data["LocationId"] = c.Arg(2);
				asset.Data["LocationName"] = null;
			}
			asset.Updated = DateTime.Now;
			c.Store.Stamp("Assets");
			return Ok;
		}

		/// <summary>checkpoint/devices/associate/{pin} with the device name as a JSON string: names the device that
		/// shows that PIN, or adds it, registration completed now.</summary>
		static object AssociateDevice(Call c)
		{
			var table = ManagementRoutes.Part(c, "devices", "CheckpointDevices");
			if (c.Arg(1) != "associate")
				throw new StandInException("No route checkpoint/devices/" + c.Arg(1));
			var device = c.Store.Find(table, "Pin", c.Arg(2))?.Data ?? new JObject { ["CheckpointId"] = Guid.NewGuid().ToString(), ["Pin"] = c.Arg(2) };
			device["CheckpointName"] = (string)c.Body ?? throw new StandInException("AssociateDevice needs a device name");
			device["CheckpointDeviceRegistrationCompletionDate"] = DateTime.Now;
			return ManagementRoutes.Save(c.Store, table, "CheckpointId", device, null);
		}

		/// <summary>MIS/GetSimsConnectorVersionNumber: the version held in the settings, when the MIS in use is SIMS.</summary>
		static object SimsConnectorVersion(Call c)
		{
			ManagementRoutes.Part(c, "GetSimsConnectorVersionNumber", "Settings");
			c.Store.Settings.TryGetValue("<MISUsed>", out var mis);
			if (mis != "SIMS" || !c.Store.Settings.TryGetValue("<SIMSConnectorVersion>", out var version))
				throw new StandInException($"No SIMS connector version held (the MIS in use is '{mis}')");
			return version;
		}

		/// <summary>GetColLength/{table}/{column}: the length of the longest value held in that field, as text.</summary>
		static object ColumnLength(Call c)
		{
			var values = c.Store.All(c.Arg(0)).Select(r => r.SelectToken(c.Arg(1))).Where(v => v != null).ToList();
			if (values.Count == 0)
				throw new StandInException($"No column '{c.Arg(1)}' in table '{c.Arg(0)}'");
			return values.Max(v => v.ToString().Length).ToString();
		}

		/// <summary>A caller's path (Windows, file: URI or relative) as the same path below the working directory.</summary>
		internal static string BelowHere(string path)
		{
			if (string.IsNullOrEmpty(path))
				throw new StandInException("No file path sent");
			if (path.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
				path = new Uri(path).LocalPath;
			var relative = Regex.Replace(path.Replace('\\', '/').TrimStart('/'), "^[A-Za-z]:/*", "");
			if (relative.Split('/').Contains(".."))
				throw new StandInException($"'{path}' leaves the stand-in's folder");
			return Path.Combine(Directory.GetCurrentDirectory(), relative);
		}

		static object ExportBitmap(Call c)
		{
			var path = BelowHere((string)c.Json["FilePath"]);
			byte[] data;
			try { data = Convert.FromBase64String((string)c.Json["Bitmap"] ?? ""); }
			catch (FormatException) { throw new StandInException("The Bitmap is not Base64"); }
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			File.WriteAllBytes(path, data);
			return true;
		}

		static Dictionary<string, string> AppFiles(Call c, Func<byte[], string> describe)
		{
			var folder = BelowHere("Applications/" + c.Arg(0));
			if (!Directory.Exists(folder))
				throw new StandInException($"No application '{c.Arg(0)}' in the stand-in's Applications folder");
			return Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal)
				.ToDictionary(f => f.Substring(folder.Length + 1), f => describe(File.ReadAllBytes(f)));
		}
	}
}
