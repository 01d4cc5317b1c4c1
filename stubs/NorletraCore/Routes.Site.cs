// Stand-in for the NorletraCore API: the routes that GallaLia's tests call (Site group), one handler each, sharing the store.
// Events and attendees, reports, notifications and messages, licences (every licence added or switched on
// is refused), cores, door access, questionnaires, companies and trusts (central sync: Routes.Central.cs).
// Routes whose path has a fixed prefix (DoorAccess/..., Licence/..., Biometric/Core/Register)
// are one route per verb, handed on by their first segment.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class SiteRoutes
	{
		const string LicenceRefused = "Refused: this datastore holds no key to verify licences and no licence server to ask";

		public static readonly List<Route> All = new List<Route>
		{
			// Events ({EventID, EventName, StartDate, EndDate, Members: [prebook ids], ...})
			// and their attendees (prebooks whose EventName names the event)
			new Route("POST", "AddEvent", 0, AddEvent),
			new Route("POST", "AddEventVisitors", 0, AddEventVisitors),
			new Route("DELETE", "DeleteEvent", 1, c => Delete(c, "Events", "EventID")),
			new Route("GET", "GetAttendees", 3, c => ((JArray)c.Store.Get("Events", "EventID", c.Arg(0)).Data["Members"])
				.Select(id => c.Store.Find("Prebooked", "PreBookedID", (string)id)).Where(p => p != null).Select(p => new JObject
				{
					["BasicDetails"] = p.Data.DeepClone(),
					["Activity"] = c.Bool(1) ? new JArray(c.Store.Where("PrebookActivity", "PreBookedID", (string)p.Data["PreBookedID"])) : null,
					["Answers"] = c.Bool(2) ? new JArray(c.Store.Where("PrebookAnswers", "PreBookedID", (string)p.Data["PreBookedID"])) : null,
				})),

			// Reports, notifications and their history, InView messages (shown from StartDate to EndDate)
			new Route("POST", "AddReport", 0, c => Put(c, "Reports", "ID")),
			new Route("GET", "GetAllReports", 0, c => c.Store.All("Reports")),
			new Route("DELETE", "DeleteReport", 1, c => Delete(c, "Reports", "ID")),
			new Route("POST", "AddNotification", 0, c => Put(c, "Notifications", "ID")),
			new Route("POST", "AddNotificationHistory", 0, c =>
			{
				c.Store.Get("Notifications", "ID", (string)c.Json["NotificationID"]);
				c.Store.Add("NotificationHistory", c.Json);
				return Ok();
			}),
			new Route("GET", "GetHistoryByNotificationId", 1, c => c.Store.Where("NotificationHistory", "NotificationID", c.Arg(0))),
			new Route("POST", "AddInViewMessage", 0, c => Put(c, "InViewMessages", "ID")),
			new Route("GET", "GetInViewMessages", 2, c => c.Store.All("InViewMessages")
				.Where(m => Store.DateOf(m, "StartDate") <= c.Date(1) && Store.DateOf(m, "EndDate") >= c.Date(0))),

			// Licences: nothing here adds or switches one on
			new Route("POST", "ImportLicences", 0, c => LicenceRefused),
			new Route("GET", "Licence", 1, Sub(("AutoUpdate", c => new Dictionary<string, string> { ["response"] = LicenceRefused }))),
			new Route("PATCH", "EnableRFIDInUseCoresByIDAsync", 0, c => throw new StandInException(LicenceRefused)),
			new Route("PATCH", "DisableRFIDInUseCoresByIDAsync", 0, c => SetCoreFlag(c, "RFIDInUse", false)),
			new Route("PATCH", "EnableBarcodeInUseCoresByIDAsync", 0, c => throw new StandInException(LicenceRefused)),
			new Route("PATCH", "DisableBarcodeInUseCoresByIDAsync", 0, c => SetCoreFlag(c, "BarcodeInUse", false)),

			// Cores: registration by hardware ID, locking, instructions, biometric registration
			new Route("PUT", "RegisterCore", 3, RegisterCore),
			new Route("GET", "GetRegisteredCoreByID", 1, c => c.Store.Get("RegisteredCores", "ID", c.Arg(0)).Data),
			new Route("GET", "GetAllRegisteredCores", 0, c => c.Store.All("RegisteredCores")),
			new Route("PATCH", "LockCoresByID", 0, c => SetCoreFlag(c, "Locked", true)),
			new Route("PATCH", "UnlockCoresByID", 0, c => SetCoreFlag(c, "Locked", false)),
			new Route("PATCH", "LockPupilsForCoresByID", 0, c => SetCoreFlag(c, "PupilLocked", true)),
			new Route("PATCH", "UnlockPupilsForCoresByID", 0, c => SetCoreFlag(c, "PupilLocked", false)),
			new Route("PATCH", "LockPersonnelForCoresByID", 0, c => SetCoreFlag(c, "PersonnelLocked", true)),
			new Route("PATCH", "UnlockPersonnelForCoresByID", 0, c => SetCoreFlag(c, "PersonnelLocked", false)),
			new Route("PATCH", "EnablePupilsForSingleUseForCoresByID", 0, c => SetCoreFlag(c, "PupilUnlockSingleUse", true)),
			new Route("PATCH", "DisablePupilsForSingleUseForCoresByID", 0, c => SetCoreFlag(c, "PupilUnlockSingleUse", false)),
			new Route("PUT", "AddCoreInstruction", 0, c =>
			{
				c.Store.Get("RegisteredCores", "ID", (string)c.Json["CoreId"]);
				if (string.IsNullOrEmpty((string)c.Json["InstructionDate"]))
					c.Json["InstructionDate"] = DateTime.Now;
				return Put(c, "CoreInstructions", "InstructionId");
			}),
			new Route("GET", "GetCoreInstructions", 1, c => c.Store.Where("CoreInstructions", "CoreId", c.Arg(0))),
			// Biometric/Core/Register/{hardwareID}: true when a registered core has that hardware ID
			new Route("PUT", "Biometric", 3, c =>
			{
				if (c.Arg(0) != "Core" || c.Arg(1) != "Register")
					throw new StandInException($"No route Biometric/{c.Arg(0)}/{c.Arg(1)}");
				var core = c.Store.Find("RegisteredCores", "HardwareID", c.Arg(2));
				if (core == null)
					return false;
				core.Data["Biometric"] = true;
				c.Store.Stamp("RegisteredCores");
				return true;
			}),

			// Door access: user associations; doors, readers, departments, access levels, door users and listeners (AccessRoutes)
			new Route("GET", "DoorAccess", 1, Sub(("GetDoorAccessUserAssociations", c => c.Store.All("DoorAccessUserAssociations")),
				("GetDoors", c => c.Store.All("Doors")),
				("GetDoorReaders", c => c.Store.All("DoorReaders")),
				("GetDepartments", c => c.Store.All("DoorDepartments")),
				("GetAccessLevels", c => c.Store.All("AccessLevels")),
				("GetVisitorAccounts", c => c.Store.Where("DoorUsers", "RecordType", "Visitor")),
				("GetDoorListeners", c => c.Store.All("DoorListeners")),
				("CreateDoorAccessUsersFromPersonnelAndPupils", AccessRoutes.CreateDoorUsers))),
			new Route("PUT", "DoorAccess", 1, Sub(
				("AddDoorListener", c => Put(c, "DoorListeners", "ID")),
				("AddDoorAccessUserAssociation", c => Put(c, "DoorAccessUserAssociations", "ID")),
				("UpdateDoorAccessUserAssociation", c =>
				{
					c.Store.Get("DoorAccessUserAssociations", "ID", (string)c.Json["ID"]);
					return Put(c, "DoorAccessUserAssociations", "ID");
				}))),
			new Route("DELETE", "DoorAccess", 2, Sub(("DeleteDoorAccessUserAssociation", c => Delete(c, "DoorAccessUserAssociations", "ID", 1)),
				("DeleteDoorListener", c => Delete(c, "DoorListeners", "ID", 1)))),

			// Questionnaires, listed by what they are linked to (a staff record or a company); outstanding
			// while not completed, or once expired
			new Route("PUT", "AddQuestionnaire", 0, c => Put(c, "Questionnaires", "Id")),
			new Route("GET", "GetQuestionnaires", 1, c => c.Store.Where("Questionnaires", "LinkId", c.Arg(0))),
			new Route("DELETE", "DeleteQuestionnaire", 1, c => Delete(c, "Questionnaires", "Id")),
			new Route("GET", "CheckForOutstandingQuestionnairesAgainstPersonnel", 1, c => c.Store.Where("Questionnaires", "LinkId", c.Arg(0)).Any(Outstanding)),

			// Companies, their personnel ({CompanyID, DBSID} links) and trusts
			new Route("PUT", "AddCompany", 0, c => Put(c, "Companies", "CompanyID")),
			new Route("GET", "GetCompanyList", 1, c => c.Store.All("Companies").Where(k => c.Bool(0) || Store.Flag(k, "Enabled"))),
			new Route("DELETE", "DeleteCompany", 1, c => Delete(c, "Companies", "CompanyID")),
			new Route("GET", "AddDbsRecordToCompany", 2, c =>
			{
				c.Store.Get("Companies", "CompanyID", c.Arg(0));
				c.Store.Get("DBS", "ID", c.Arg(1));
				c.Store.Add("CompanyPersonnel", new JObject { ["CompanyID"] = c.Arg(0), ["DBSID"] = c.Arg(1) });
				return Ok();
			}),
			new Route("GET", "GetCompanyPersonnel", 1, c => c.Store.Where("CompanyPersonnel", "CompanyID", c.Arg(0))
				.Select(link => c.Store.Get("DBS", "ID", (string)link["DBSID"]).Data)),
			new Route("POST", "AddTrust", 0, c => Put(c, "Trusts", "ID")),
			new Route("GET", "GetTrusts", 0, c => c.Store.All("Trusts")),
			new Route("DELETE", "DeleteTrust", 1, c => Delete(c, "Trusts", "ID")),
		};

		internal static Dictionary<string, string> Ok() => new Dictionary<string, string> { ["response"] = "OK" };

		/// <summary>Hands the call on by its first path segment.</summary>
		internal static Func<Call, object> Sub(params (string Name, Func<Call, object> Handler)[] routes) => c =>
			routes.FirstOrDefault(r => r.Name.Equals(c.Arg(0), StringComparison.OrdinalIgnoreCase)).Handler?.Invoke(c)
			?? throw new StandInException("No route " + string.Join("/", c.Args));

		/// <summary>A questionnaire not completed, or completed and expired.</summary>
		internal static bool Outstanding(JObject q) => !Store.Flag(q, "Completed") || (Store.Flag(q, "Expires") && Store.DateOf(q, "ExpiryDate") < DateTime.Now);

		static bool Blank(string id) => string.IsNullOrEmpty(id) || id == Guid.Empty.ToString();

		/// <summary>Adds the record, or replaces the one with its id; a blank id is given one.</summary>
		internal static string Upsert(Store store, string table, string idField, JObject item)
		{
			if (Blank((string)item[idField]))
				item[idField] = Guid.NewGuid().ToString();
			store.Put(table, idField, item);
			return (string)item[idField];
		}

		internal static Dictionary<string, string> Put(Call c, string table, string idField) =>
			new Dictionary<string, string> { ["response"] = "OK", [idField] = Upsert(c.Store, table, idField, c.Json) };

		internal static Dictionary<string, string> Delete(Call c, string table, string idField, int arg = 0)
		{
			ManagementRoutes.Delete(c.Store, table, idField, c.Arg(arg));
			return Ok();
		}

		/// <summary>Runs the action on each record of the body's array and answers how many there were.</summary>
		internal static int Each(Call c, Action<JObject> action)
		{
			var items = c.Array;
			foreach (JObject item in items)
				action(item);
			return items.Count;
		}

		static object SetCoreFlag(Call c, string field, bool value)
		{
			var cores = ((JArray)c.Body).Select(id => c.Store.Get("RegisteredCores", "ID", (string)id)).ToList();
			foreach (var core in cores)
				core.Data[field] = value;
			c.Store.Stamp("RegisteredCores");
			return true;
		}

		static object AddEvent(Call c)
		{
			var ev = c.Json;
			ev["Members"] = ev["Members"] ?? new JArray();
			return new Dictionary<string, string> { ["response"] = "OK", ["EventID"] = Upsert(c.Store, "Events", "EventID", ev) };
		}

		/// <summary>Stores each prebook and makes it a member of the event its EventName names.</summary>
		internal static object AddEventVisitors(Call c)
		{
			Each(c, prebook =>
			{
				var members = (JArray)c.Store.Get("Events", "EventName", (string)prebook["EventName"]).Data["Members"];
				var id = Upsert(c.Store, "Prebooked", "PreBookedID", prebook);
				if (!members.Any(m => (string)m == id))
					members.Add(id);
			});
			c.Store.Stamp("Events");
			return Ok();
		}

		static object RegisterCore(Call c)
		{
			var core = c.Store.Find("RegisteredCores", "HardwareID", c.Arg(0))?.Data
				?? new JObject { ["ID"] = Guid.NewGuid().ToString(), ["HardwareID"] = c.Arg(0), ["Locked"] = false };
			core["Name"] = c.Arg(1);
			core["LocationName"] = c.Arg(2);
			core["LastSeen"] = DateTime.Now;
			Upsert(c.Store, "RegisteredCores", "ID", core);
			return core;
		}
	}
}
