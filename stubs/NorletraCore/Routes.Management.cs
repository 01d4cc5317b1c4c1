// Stand-in for the NorletraCore API: the routes that GallaLia's tests call (Management group), one handler each, sharing the store.
// A path whose first segment is shared (checkpoint/..., Personnel/..., LessonScan/..., Pupils/...,
// NorleTraQuickScan/..., HealthDeclaration/..., Visitors/...) is one route per verb and argument count;
// its first argument names the resource, checked by Part.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class ManagementRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };

		public static readonly List<Route> All = new List<Route>
		{
			// Offsite assets ({Id (int, given by the store), AssetId, ...}) and checkpoint devices (by CheckpointId)
			new Route("PUT", "AddOffsiteAsset", 0, c => Save(c.Store, "OffsiteAssets", "Id", c.Json, NextNumber)),
			new Route("GET", "GetOffsiteAssets", 0, c => c.Store.All("OffsiteAssets")),
			new Route("DELETE", "DeleteOffsiteAsset", 1, c => Delete(c.Store, "OffsiteAssets", "Id", c.Arg(0))),
			new Route("PUT", "checkpoint", 1, c => Save(c.Store, Part(c, "devices", "CheckpointDevices"), "CheckpointId", c.Json, NewGuid)),
			new Route("GET", "checkpoint", 1, c => c.Store.All(Part(c, "devices", "CheckpointDevices"))),
			new Route("DELETE", "checkpoint", 2, SiteRoutes.Sub(
				("devices", c => Delete(c.Store, "CheckpointDevices", "CheckpointId", c.Arg(1))),
				("action", c => Delete(c.Store, "CheckpointActions", "ActionId", c.Arg(1))))),

			// Departments, absence types, absences, holiday allowances (by DBSID) and personnel bookings
			new Route("POST", "AddDepartment", 0, c => Save(c.Store, "Departments", "ID", c.Json, NewGuid)),
			new Route("GET", "ListDepartments", 0, c => c.Store.All("Departments")),
			new Route("DELETE", "DeleteDepartment", 1, c => DeleteWith(c, "Departments", "ID", "WorkingHours", "DBSID")),
			new Route("POST", "AddAbsenceType", 0, c => Save(c.Store, "AbsenceTypes", "ID", c.Json, NewGuid)),
			new Route("GET", "ListAbsenceType", 0, c => c.Store.All("AbsenceTypes")),
			new Route("POST", "AddAbsence", 0, AddAbsence),
			new Route("GET", "ListAbsence", 0, c => c.Store.All("Absences")),
			new Route("DELETE", "DeleteAbsence", 1, c => Delete(c.Store, "Absences", "ID", c.Arg(0))),
			new Route("POST", "AddHolidayAllowance", 0, c => Save(c.Store, "HolidayAllowances", "DBSID", c.Json, null)),
			new Route("GET", "ListHolidayAllowance", 1, c => c.Store.Where("HolidayAllowances", "DBSID", c.Arg(0))),
			new Route("POST", "Personnel", 1, c => Save(c.Store, Part(c, "Prebook", "PersonnelBookings"), "ID", c.Json, NewGuid)),
			// Personnel/Prebook/{linkId}/{from}/{to}: the link's bookings expected within the range
			new Route("GET", "Personnel", 4, c => c.Store.Where(Part(c, "Prebook", "PersonnelBookings"), "LinkID", c.Arg(1))
				.Where(b => Store.InRange(Store.DateOf(b, "ExpectedDate"), c.Date(2), c.Date(3)))),
			new Route("DELETE", "Personnel", 2, c => Delete(c.Store, Part(c, "Prebook", "PersonnelBookings"), "ID", c.Arg(1))),

			// MIS marks ({ID (int), PupilID, MarkType, Mark, MarkDate}), class session marks, lesson timetables and rooms
			new Route("POST", "AddExternalMark", 0, c => Save(c.Store, "ExternalMarks", "ID", c.Json, NextNumber)),
			new Route("GET", "GetExternalMarks", 0, c => c.Store.All("ExternalMarks")),
			new Route("GET", "GetExternalMarksByType", 1, c => c.Store.Where("ExternalMarks", "MarkType", c.Arg(0))),
			new Route("GET", "GetTodaysMarksForPupil", 1, c => c.Store.Where("ExternalMarks", "PupilID", c.Arg(0))
				.Where(m => Store.DateOf(m, "MarkDate")?.Date == DateTime.Today)),
			new Route("DELETE", "DeleteExternalMark", 1, c => Delete(c.Store, "ExternalMarks", "ID", c.Arg(0))),
			new Route("POST", "WriteClassMarkSessionMarks", 0, WriteClassMarkSessionMarks),
			new Route("GET", "GetClassMarkSessionMarks", 1, c => c.Store.Where("ClassMarkSessionMarks", "FormID", c.Arg(0))),
			new Route("POST", "Pupils", 1, c => SaveAll(c, Part(c, "Timetables", "PupilTimetables"), null)),
			// Pupils/Timetables/{from}/{to}/{pupilId}
			new Route("GET", "Pupils", 4, c => c.Store.Where(Part(c, "Timetables", "PupilTimetables"), "PupilId", c.Arg(3))
				.Where(t => Store.InRange(Store.DateOf(t, "StartDateTime"), c.Date(1), c.Date(2)))),
			new Route("PUT", "LessonScan", 1, c => SaveAll(c, Part(c, "Rooms", "Rooms"), "RoomId")),
			// LessonScan/Rooms?RoomId={id}&RoomEnabled={True|False}: the rooms that match each filter given
			new Route("GET", "LessonScan", 1, c => c.Store.All(Part(c, "Rooms", "Rooms"))
				.Where(r => c.Query["RoomId"] == null || string.Equals((string)r["RoomId"], c.Query["RoomId"], StringComparison.OrdinalIgnoreCase))
				.Where(r => c.Query["RoomEnabled"] == null || Store.Flag(r, "Enabled") == bool.Parse(c.Query["RoomEnabled"]))),

			// Files (Content only when asked for; a UsedBy of "empty" means ""), system errors ({ID (int), ..., Actioned})
			// and translated phrases ({LangID, Phrase, Translation})
			new Route("POST", "AddFile", 0, c => Save(c.Store, "Files", "FileID", c.Json, NewGuid)),
			new Route("GET", "ListFiles", 2, c => c.Store.Where("Files", "UsedBy", c.Arg(0) == "empty" ? "" : c.Arg(0))
				.Select(f => c.Bool(1) ? f : Without(f, "Content"))),
			new Route("GET", "GetFile", 2, c => c.Bool(1) ? c.Store.Get("Files", "FileID", c.Arg(0)).Data : Without(c.Store.Get("Files", "FileID", c.Arg(0)).Data, "Content")),
			new Route("DELETE", "DeleteFile", 1, c => Delete(c.Store, "Files", "FileID", c.Arg(0))),
			new Route("POST", "AddSystemError", 0, c => Save(c.Store, "SystemErrors", "ID", c.Json, NextNumber)),
			// GetUnactionedSystemErrors/{showImage}/{minError}/{maxError}: unactioned errors whose ID is in the range
			new Route("GET", "GetUnactionedSystemErrors", 3, c => c.Store.All("SystemErrors")
				.Where(e => !Store.Flag(e, "Actioned") && (int)e["ID"] >= int.Parse(c.Arg(1)) && (int)e["ID"] <= int.Parse(c.Arg(2)))
				.Select(e => c.Bool(0) ? e : Without(e, "Image"))),
			new Route("PUT", "SetSystemErrorProcessed", 1, c => Mark(c.Store, "SystemErrors", "ID", c.Arg(0), "Actioned", true)),
			new Route("POST", "UpdateTranslation", 0, UpdateTranslation),
			new Route("POST", "GetFullTranslation", 1, c => c.Store.Where("Translations", "LangID", c.Arg(0))),
			// The phrase named by the PropertyType, in the language of the IsoCode
			new Route("POST", "GetTranslation", 0, c => (string)c.Store.Where("Translations", "LangID", (string)c.Json["IsoCode"])
				.FirstOrDefault(t => (string)t["Phrase"] == (string)c.Json["PropertyType"])?["Translation"]
				?? throw new StandInException($"No translation of '{c.Json["PropertyType"]}' in '{c.Json["IsoCode"]}'")),

			// Incidents ({ID, PersonID, IncidentType, IncidentDate, Details}), checks and staff members' checks
			new Route("POST", "AddIncident", 0, c => Save(c.Store, "Incidents", "ID", c.Json, NewGuid)),
			new Route("DELETE", "DeleteIncident", 1, c => Delete(c.Store, "Incidents", "ID", c.Arg(0))),
			new Route("GET", "GetIncidentsByDateRange", 2, c => c.Store.All("Incidents")
				.Where(i => Store.InRange(Store.DateOf(i, "IncidentDate"), c.Date(0), c.Date(1)))),
			new Route("GET", "GetIncidentById", 1, c => c.Store.Get("Incidents", "ID", c.Arg(0)).Data),
			new Route("GET", "GetIncidentByPersonId", 1, c => c.Store.Where("Incidents", "PersonID", c.Arg(0))),
			new Route("GET", "IncidentTypes", 0, c => c.Store.All("Incidents").Select(i => (string)i["IncidentType"]).Distinct()),
			new Route("POST", "AddCheck", 0, c => Save(c.Store, "Checks", "CheckID", c.Json, NewGuid)),
			new Route("GET", "ListChecks", 0, c => c.Store.All("Checks")),
			new Route("DELETE", "DeleteCheck", 1, c => DeleteWith(c, "Checks", "CheckID", "DBSChecks", "CheckID")),
			new Route("POST", "AddDBSCheck", 0, AddDBSCheck),
			new Route("GET", "GetDbsChecks", 0, c => c.Store.All("DBSChecks")),

			// Passport: a visitor's pupil associations by email; QuickScan devices (by HardwareId); health declarations
			new Route("GET", "Visitors", 2, c => c.Store.Where(Part(c, "PupilAssociationDetails", "PupilContacts"), "EmailAddress", c.Arg(1))),
			// NorleTraQuickScan/{hardwareId}/Room with the room as a JSON string
			new Route("PUT", "NorleTraQuickScan", 2, c => c.Arg(1) == "Room"
				? Mark(c.Store, "QuickScans", "HardwareId", c.Arg(0), "LessonScanRooms", (string)c.Body)
				: throw new StandInException($"No route NorleTraQuickScan/{c.Arg(0)}/{c.Arg(1)}")),
			new Route("GET", "NorleTraQuickScan", 2, QuickScan),
			// HealthDeclaration/Core/Decline/{coreName}/{prebookedId}: the prebooked visitor declined on that core
			new Route("PUT", "HealthDeclaration", 4, HealthDecline),

			// Active Directory: sign-in against the directory's users ({SamAccountName, Password, ...}) and field mappings
			new Route("POST", "PerformADAuth", 0, PerformADAuth, Auth.None),
			// GetADUsers?distinguishedNameFilterString={dn}: the users at or below that DN (all with none given)
			new Route("GET", "GetADUsers", 0, c => c.Store.All("ADUsers")
				.Where(u => string.IsNullOrEmpty(c.Query["distinguishedNameFilterString"]) || ((string)u["DistinguishedName"]).EndsWith(c.Query["distinguishedNameFilterString"], StringComparison.OrdinalIgnoreCase))
				.Select(u => Without(u, "Password"))),
			new Route("POST", "AddADMapping", 2, c => Save(c.Store, "ADMappings", "ADFieldName", new JObject { ["ADFieldName"] = c.Arg(0), ["DBSFieldName"] = c.Arg(1) }, null)),
			new Route("GET", "ListADMappings", 0, c => c.Store.All("ADMappings").ToDictionary(m => (string)m["ADFieldName"], m => (string)m["DBSFieldName"])),
			new Route("DELETE", "DeleteADMapping", 1, c => Delete(c.Store, "ADMappings", "ADFieldName", c.Arg(0))),
		};

		/// <summary>The table behind a shared route's first argument, or a 500 for another resource.</summary>
		internal static string Part(Call c, string name, string table) =>
			string.Equals(c.Arg(0), name, StringComparison.OrdinalIgnoreCase) ? table : throw new StandInException($"No route for '{string.Join("/", c.Args)}'");

		internal static JToken NewGuid(Store store, string table, string idField) => Guid.NewGuid().ToString();

		/// <summary>The next whole-number id of a table.</summary>
		internal static JToken NextNumber(Store store, string table, string idField) => store.All(table).Select(r => (int)r[idField]).DefaultIfEmpty().Max() + 1;

		static bool IsBlank(JToken id) => id == null || id.Type == JTokenType.Null || (string)id == "" || (string)id == "0" || (string)id == Guid.Empty.ToString();

		/// <summary>Adds the record, or replaces the one with its id; a blank id is given one by newId (when there is one).</summary>
		internal static object Save(Store store, string table, string idField, JObject item, Func<Store, string, string, JToken> newId)
		{
			if (newId != null && IsBlank(item[idField]))
				item[idField] = newId(store, table, idField);
			store.Put(table, idField, item);
			return new Dictionary<string, string> { ["response"] = "OK", [idField] = (string)item[idField] };
		}

		/// <summary>Saves each record of an array body (replacing by idField when one is given).</summary>
		static object SaveAll(Call c, string table, string idField)
		{
			foreach (JObject item in c.Array)
				if (idField == null)
					c.Store.Add(table, item);
				else
					c.Store.Put(table, idField, item);
			return Ok;
		}

		internal static object Delete(Store store, string table, string idField, string id)
		{
			store.Table(table).Remove(store.Get(table, idField, id));
			store.Stamp(table);
			return Ok;
		}

		/// <summary>Deletes the record named by the first argument and the rows of another table that name it.</summary>
		internal static object DeleteWith(Call c, string table, string idField, string rows, string rowField)
		{
			Delete(c.Store, table, idField, c.Arg(0));
			c.Store.Table(rows).RemoveAll(r => (string)r.Data[rowField] == c.Arg(0));
			c.Store.Stamp(rows);
			return Ok;
		}

		/// <summary>Removes the rows that match (a 500 naming what when there are none) and stamps the table and any others named.</summary>
		internal static object RemoveAll(Store store, string table, Func<JObject, bool> match, string what, params string[] alsoStamp)
		{
			if (store.Table(table).RemoveAll(r => match(r.Data)) == 0)
				throw new StandInException($"No record in {table} for {what}");
			store.Stamp(table);
			foreach (var other in alsoStamp)
				store.Stamp(other);
			return Ok;
		}

		internal static object Mark(Store store, string table, string idField, string id, string field, JToken value)
		{
			var row = store.Get(table, idField, id);
			row.Data[field] = value;
			row.Updated = DateTime.Now;
			store.Stamp(table);
			return Ok;
		}

		internal static JObject Without(JObject item, string field)
		{
			var copy = (JObject)item.DeepClone();
			copy.Remove(field);
			return copy;
		}

		/// <summary>An absence of a known staff member and absence type.</summary>
		static object AddAbsence(Call c)
		{
			c.Store.Get("DBS", "ID", (string)c.Json["DBSID"]);
			c.Store.Get("AbsenceTypes", "ID", (string)c.Json["AbsenceTypeID"]);
			return Save(c.Store, "Absences", "ID", c.Json, NewGuid);
		}

		/// <summary>Each mark replaces the one for the same form, pupil and session; answers a bare true.</summary>
		static object WriteClassMarkSessionMarks(Call c)
		{
			foreach (JObject mark in c.Array)
			{
				c.Store.Table("ClassMarkSessionMarks").RemoveAll(r => new[] { "FormID", "PupilID", "Session" }.All(f => (string)r.Data[f] == (string)mark[f]));
				c.Store.Add("ClassMarkSessionMarks", mark);
			}
			return true;
		}

		/// <summary>A phrase's translation replaces the one held for the same language.</summary>
		static object UpdateTranslation(Call c)
		{
			var phrase = c.Json;
			c.Store.Table("Translations").RemoveAll(r => (string)r.Data["LangID"] == (string)phrase["LangID"] && (string)r.Data["Phrase"] == (string)phrase["Phrase"]);
			c.Store.Add("Translations", phrase);
			return Ok;
		}

		/// <summary>A check of a known staff member against a known check; replaces that member's earlier one.</summary>
		static object AddDBSCheck(Call c)
		{
			var check = c.Json;
			c.Store.Get("DBS", "ID", (string)check["DBSID"]);
			c.Store.Get("Checks", "CheckID", (string)check["CheckID"]);
			c.Store.Table("DBSChecks").RemoveAll(r => (string)r.Data["DBSID"] == (string)check["DBSID"] && (string)r.Data["CheckID"] == (string)check["CheckID"]);
			c.Store.Add("DBSChecks", check);
			return Ok;
		}

		/// <summary>NorleTraQuickScan/ApproveQuickScan|QuickScanInfo|RemoveQuickScan/{hardwareId}</summary>
		static object QuickScan(Call c)
		{
			var device = c.Store.Get("QuickScans", "HardwareId", c.Arg(1));
			switch (c.Arg(0))
			{
				case "ApproveQuickScan":
					device.Data["DeviceApproved"] = true;
					device.Data["DateApproved"] = DateTime.Now;
					device.Updated = DateTime.Now;
					c.Store.Stamp("QuickScans");
					return Ok;
				case "QuickScanInfo":
					return device.Data;
				case "RemoveQuickScan":
					return Delete(c.Store, "QuickScans", "HardwareId", c.Arg(1));
				default:
					throw new StandInException($"No route NorleTraQuickScan/{c.Arg(0)}");
			}
		}

		/// <summary>HealthDeclaration/Core/Decline/{coreName}[/{prebookedId}]: a visitor, or that prebooked visitor, declined on the core.</summary>
		internal static object HealthDecline(Call c)
		{
			if (c.Arg(0) != "Core" || c.Arg(1) != "Decline")
				throw new StandInException($"No route for '{string.Join("/", c.Args)}'");
			var prebook = c.Args.ElementAtOrDefault(3);
			if (prebook != null)
				c.Store.Get("Prebooked", "PreBookedID", prebook);
			c.Store.Add("HealthDeclines", new JObject { ["CoreName"] = c.Arg(2), ["PreBookedID"] = prebook, ["DeclinedAt"] = DateTime.Now });
			return Ok;
		}

		/// <summary>A directory user's name and password give a security token for later calls.</summary>
		static object PerformADAuth(Call c)
		{
			var user = c.Store.Find("ADUsers", "SamAccountName", (string)c.Json["ADUsername"]);
			if (user == null || (string)user.Data["Password"] != (string)c.Json["ADPassword"])
				throw new StandInException("Active Directory sign-in refused for " + c.Json["ADUsername"]);
			return Program.IssueToken((string)user.Data["SamAccountName"]);
		}
	}
}
