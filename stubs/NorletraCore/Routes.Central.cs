// Stand-in for the NorletraCore API: the NorleTraCentral routes (Central group), sharing the store. One stand-in
// plays both the site's datastore and the central hub, as GallaLia reaches both through the same NetworkInfo.
// The site's side: its own staff (DBS) records, events and scan codes (DBS, DBSEvents, ScanCodes), its own
// satellite info (LocalSatellite) and the records the centre rejected (CentralRejectedRecords).
// The centre's side: what satellites send it, in tables of its own (CentralDBSRecords, CentralDBSEvents,
// CentralScanCodes, CentralDisabledRecords, CentralSatellites), each item marked with the SatelliteID of its
// sender - the site's own satellite, as the credentials name one site - so the collect routes give back what the
// sync routes stored, less what the excluded satellite sent. Messages (CentralMessages) and satellites (Satellites).
// NorleTraCentral/{name}/... is one route per verb and argument count, handed on by name (SiteRoutes.Sub).
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class CentralRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
			new Route("GET", "NorleTraCentral", 1, SiteRoutes.Sub(
				// Central messages (unprocessed until marked) and satellites
				("GetCentralMessages", c => c.Store.All("CentralMessages").Where(m => !Store.Flag(m, "Processed"))),
				("GetAllSatelliteInfoAsync", c => c.Store.All("Satellites")),
				// The hub: up (asked without a token), its licence (the latest expiry held), what satellites sent it
				("Status", c => true),
				("LicenceExpiration", c => c.Store.All("Licences").Select(l => Store.DateOf(l, "ExpiryDate")).Max() ?? throw new StandInException("No licence held")),
				("GetCentralReducedDBSRecords", c => c.Store.All("CentralDBSRecords").Select(r => r["BasicDetails"])),
				("CollectAllScaninfo", c => c.Store.All("CentralScanCodes")),
				("CollectSatelliteInfo", c => c.Store.All("CentralSatellites")),
				("GetAllowCentralDuplications", c => c.Store.Settings.TryGetValue("<AllowCentralDuplications>", out var allow) && (allow == "1" || allow.Equals("True", StringComparison.OrdinalIgnoreCase))),
				// The site: its records' ids and their scan codes by the query's filters (scan codes stored since scancodeCreatedFrom)
				("CollectLocalDbsIds", c => Guids(LocalRecords(c, ("enabled", "EnableRecord"), ("syncToAll", "SyncToAll"), ("syncToCentral", "SyncToCentral"),
					("createdLocally", "CreatedLocally"), ("isStaff", "MemberOfStaff")).Select(d => (string)d["ID"]))),
				("CollectLocalScaninfo", LocalScanCodes),
				// Its own satellite info (null until created), valid while the centre holds that satellite
				("CollectLocalSatelliteInfo", c => (object)c.Store.All("LocalSatellite").FirstOrDefault() ?? JValue.CreateNull()),
				("GetValidCentralSatellite", c => Own(c) != null && c.Store.Find("CentralSatellites", "SatelliteID", Own(c)) != null),
				// Records the centre rejected, until resolved and removed; the centre's messages to this site's satellite
				("GetCentralRejectedRecordData", c => c.Store.All("CentralRejectedRecords")),
				("GetCentralResolvedRecordIds", c => Resolved(c).Select(r => (string)r.Data["CentralID"])),
				("RemoveCentralResolvedRecords", c =>
				{
					var resolved = Resolved(c).ToList();
					resolved.ForEach(r => c.Store.Table("CentralRejectedRecords").Remove(r));
					c.Store.Stamp("CentralRejectedRecords");
					return resolved.Select(r => (string)r.Data["CentralID"]);
				}),
				("GetCentralSatelliteMessages", c => c.Store.Where("CentralMessages", "SatelliteID", Own(c)).ToList()))) { NoAuth = new[] { "Status" } },
			// GetDbsRecord/{id}/{addToLocalDB}: a record the centre holds, copied into the site's records when asked;
			// CollectDBSEvents|CollectDBSRecords/{since}/{satelliteToExclude}
			new Route("GET", "NorleTraCentral", 3, SiteRoutes.Sub(
				("GetDbsRecord", GetDbsRecord),
				("CollectDBSEvents", c => Sent(c, "CentralDBSEvents", c.Date(1), c.Arg(2))),
				("CollectDBSRecords", c => Sent(c, "CentralDBSRecords", c.Date(1), c.Arg(2))))),
			// CollectLocalDBSRecords/{includeStaff}/{includeNonStaff}/{lastSyncDate}: the site's records changed since
			new Route("GET", "NorleTraCentral", 4, SiteRoutes.Sub(("CollectLocalDBSRecords", c => c.Store.Table("DBS")
				.Where(r => r.Updated >= c.Date(3) && ((bool?)r.Data["MemberOfStaff"] == true ? c.Bool(1) : c.Bool(2)))
				.Select(r => Routes.ExtendedDBS(c.Store, r.Data))))),
			// CollectDBSRecordIDs/{satelliteId}: the ids of the records that satellite sent
			new Route("GET", "NorleTraCentral", 2, SiteRoutes.Sub(("CollectDBSRecordIDs", c => Guids(c.Store.Where("CentralDBSRecords", "SatelliteID", c.Arg(1))
				.Select(r => (string)r.SelectToken("BasicDetails.ID")))))),
			new Route("PUT", "NorleTraCentral", 1, SiteRoutes.Sub(
				("CreateMessage", c => SiteRoutes.Each(c, m => c.Store.Add("CentralMessages", m)) > 0),
				("SyncLocalSatelliteInfo", c => SiteRoutes.Each(c, s => SiteRoutes.Upsert(c.Store, "Satellites", "SatelliteID", s))),
				// The site: disables its records by id (answers how many); creates its satellite info once, by name
				("DisableLocalRecordsByIds", c => c.Ids.Select(id => ManagementRoutes.Mark(c.Store, "DBS", "ID", id, "EnableRecord", false)).Count()),
				("CreateLocalSatelliteInfo", c =>
				{
					if (Own(c) != null)
						return false;
					SiteRoutes.Upsert(c.Store, "LocalSatellite", "SatelliteID", new JObject { ["Name"] = (string)c.Body, ["LastSync"] = null });
					return true;
				}),
				// The hub: keeps what the satellite sends (records by ID, scan codes by ScanID; satellites stamped LastSync)
				("SyncDBSEvents", c => Receive(c, "CentralDBSEvents", null)),
				("SyncDBSRecords", c => Receive(c, "CentralDBSRecords", "BasicDetails.ID")),
				("SyncScaninfo", c => Receive(c, "CentralScanCodes", "ScanID")),
				("SyncSatelliteInfo", c =>
				{
					c.Json["LastSync"] = DateTime.Now;
					SiteRoutes.Upsert(c.Store, "CentralSatellites", "SatelliteID", c.Json);
					return true;
				}))),
			// CollectSignInEvents/{satelliteId} with [{Key: DBSID, Value: last activity}]: later events other satellites sent;
			// SyncDisabledRecordIDs/{satelliteId} with [ids]: the records that satellite disabled (answers how many)
			new Route("PUT", "NorleTraCentral", 2, SiteRoutes.Sub(
				("CollectSignInEvents", c => c.Array.SelectMany(p => c.Store.Where("CentralDBSEvents", "DBSID", (string)p["Key"])
					.Where(e => Store.DateOf(e, "EventDateTime") > Store.DateOf((JObject)p, "Value") && !Same(e["SatelliteID"], c.Arg(1)))).ToList()),
				("SyncDisabledRecordIDs", c =>
				{
					var ids = c.Ids;
					ids.ForEach(id => c.Store.Add("CentralDisabledRecords", new JObject { ["SatelliteID"] = c.Arg(1), ["ID"] = id }));
					return ids.Count;
				}))),
			new Route("POST", "NorleTraCentral", 1, SiteRoutes.Sub(
				("UpdateLocalSatelliteInfo", c =>
				{
					c.Store.Get("LocalSatellite", "SatelliteID", (string)c.Json["SatelliteID"]);
					SiteRoutes.Upsert(c.Store, "LocalSatellite", "SatelliteID", c.Json);
					return true;
				}),
				("InsertCentralRejectedRecords", c => SiteRoutes.Each(c, r => SiteRoutes.Upsert(c.Store, "CentralRejectedRecords", "CentralID", r)) > 0),
				("ResolveCentralRejectedRecords", c => c.Ids.Select(id => ManagementRoutes.Mark(c.Store, "CentralRejectedRecords", "CentralID", id, "Resolved", true)).Count() + " resolved"),
				("DisableAndTransferCentralDuplicateRecord", Transfer),
				// {actionType, payload, satelliteId}: a message to that satellite, its text the action type and payload as JSON
				("InsertCentralSatelliteMessage", c =>
				{
					c.Store.Add("CentralMessages", new JObject { ["ID"] = Guid.NewGuid().ToString(), ["SatelliteID"] = c.Json["satelliteId"],
						["Message"] = ManagementRoutes.Without(c.Json, "satelliteId").ToString(Newtonsoft.Json.Formatting.None), ["CreatedDate"] = DateTime.Now });
					return true;
				}))),
			// CollectRecordsToDisableLocally/{satelliteId} with [ids]: those another satellite disabled
			new Route("POST", "NorleTraCentral", 2, SiteRoutes.Sub(("CollectRecordsToDisableLocally", c => c.Ids
				.Where(id => c.Store.Where("CentralDisabledRecords", "ID", id).Any(d => !Same(d["SatelliteID"], c.Arg(1)))).ToList()))),
			// CollectDbsRecordsForIds/{satelliteToExclude}/{since} with [ids]
			new Route("POST", "NorleTraCentral", 3, SiteRoutes.Sub(("CollectDbsRecordsForIds", c =>
			{
				var ids = c.Ids;
				return Sent(c, "CentralDBSRecords", c.Date(2), c.Arg(1)).Where(r => ids.Contains((string)r.SelectToken("BasicDetails.ID"), StringComparer.OrdinalIgnoreCase)).ToList();
			}))),
			new Route("PATCH", "NorleTraCentral", 1, SiteRoutes.Sub(("MarkMessageProcessed", c =>
			{
				foreach (var id in (JArray)c.Body)
					c.Store.Get("CentralMessages", "ID", (string)id).Data["Processed"] = true;
				c.Store.Stamp("CentralMessages");
				return true;
			}))),
			new Route("DELETE", "NorleTraCentral", 1, SiteRoutes.Sub(
				("ClearCentralRejectedRecords", c => Clear(c, "CentralRejectedRecords", r => true)),
				("DeleteCentralSatelliteMessages", c => Clear(c, "CentralMessages", m => Same(m["SatelliteID"], Own(c)))))),
			// DeleteScaninfo/{satelliteId} with [scan ids]: removes the codes that satellite sent
			new Route("DELETE", "NorleTraCentral", 2, SiteRoutes.Sub(("DeleteScaninfo", c =>
			{
				var codes = c.Store.Table("CentralScanCodes");
				foreach (var id in c.Ids)
					codes.Remove(codes.FirstOrDefault(r => (string)r.Data["ScanID"] == id && Same(r.Data["SatelliteID"], c.Arg(1)))
						?? throw new StandInException($"No scan code '{id}' from satellite {c.Arg(1)}"));
				c.Store.Stamp("CentralScanCodes");
				return true;
			}))),
		};

		/// <summary>The site's own satellite's id, or null before CreateLocalSatelliteInfo.</summary>
		static string Own(Call c) => (string)c.Store.All("LocalSatellite").FirstOrDefault()?["SatelliteID"];

		static bool Same(JToken id, string other) => string.Equals((string)id, other, StringComparison.OrdinalIgnoreCase);

		/// <summary>The ids that are GUIDs: the answer's shape (List&lt;Guid&gt;) cannot carry another id.</summary>
		static List<string> Guids(IEnumerable<string> ids) => ids.Where(id => Guid.TryParse(id, out _)).ToList();

		/// <summary>The site's staff records matching each True/False filter given in the query (query key, record field).
		/// A record without the field reads False, but CreatedLocally reads True: records copied from the centre say False.</summary>
		static IEnumerable<JObject> LocalRecords(Call c, params (string Key, string Field)[] filters) => c.Store.All("DBS").Where(d => filters.All(f =>
			c.Query[f.Key] == null || (d[f.Field]?.Type == JTokenType.Boolean ? (bool)d[f.Field] : f.Field == "CreatedLocally")
				== (bool.TryParse(c.Query[f.Key], out var wanted) ? wanted : throw new StandInException($"{f.Key}: '{c.Query[f.Key]}' is not True or False"))));

		/// <summary>The scan codes of the site's records that match the filters, stored since scancodeCreatedFrom when given.</summary>
		static object LocalScanCodes(Call c)
		{
			var holders = LocalRecords(c, ("recordEnabled", "EnableRecord"), ("recordSyncToCentral", "SyncToCentral"), ("recordIsStaff", "MemberOfStaff"))
				.Select(d => (string)d["ID"]).ToList();
			var from = c.Query["scancodeCreatedFrom"] == null ? DateTime.MinValue : Store.ParseDate(c.Query["scancodeCreatedFrom"]);
			return c.Store.Table("ScanCodes").Where(r => r.Updated >= from && holders.Contains((string)r.Data["SystemID"])).Select(r => r.Data).ToList();
		}

		/// <summary>Keeps the items a satellite sent, marked with their sender; one with the id of a held item replaces it.</summary>
		static bool Receive(Call c, string table, string idField)
		{
			SiteRoutes.Each(c, item =>
			{
				item["SatelliteID"] = Own(c);
				if (idField == null)
					c.Store.Add(table, item);
				else
					c.Store.Put(table, idField, item);
			});
			return true;
		}

		/// <summary>What the centre received since the date, less what the excluded satellite sent.</summary>
		static List<JObject> Sent(Call c, string table, DateTime since, string satelliteToExclude) =>
			c.Store.Table(table).Where(r => r.Updated >= since && !Same(r.Data["SatelliteID"], satelliteToExclude)).Select(r => r.Data).ToList();

		static IEnumerable<Row> Resolved(Call c) => c.Store.Table("CentralRejectedRecords").Where(r => Store.Flag(r.Data, "Resolved"));

		static bool Clear(Call c, string table, Predicate<JObject> which)
		{
			c.Store.Table(table).RemoveAll(r => which(r.Data));
			c.Store.Stamp(table);
			return true;
		}

		/// <summary>A record the centre holds (500 when none); with addToLocalDB it joins the site's records and users.</summary>
		static object GetDbsRecord(Call c)
		{
			var record = (JObject)c.Store.Get("CentralDBSRecords", "BasicDetails.ID", c.Arg(1)).Data.DeepClone();
			record.Remove("SatelliteID");
			if (c.Bool(2))
			{
				var basic = (JObject)record["BasicDetails"].DeepClone();
				basic["CreatedLocally"] = false;
				PeopleRoutes.Put(c, "DBS", "ID", basic);
				if (record["UserInfo"] is JObject user)
					PeopleRoutes.Put(c, "Users", "DBSID", (JObject)user.DeepClone());
			}
			return record;
		}

		/// <summary>Each duplicate FromID is disabled and its scan codes and sign-in events move onto ToID.</summary>
		static object Transfer(Call c)
		{
			var transfers = c.Array.Cast<JObject>().ToList();
			foreach (var transfer in transfers)
			{
				string from = (string)transfer["FromID"], to = (string)transfer["ToID"];
				c.Store.Get("DBS", "ID", to);
				ManagementRoutes.Mark(c.Store, "DBS", "ID", from, "EnableRecord", false);
				foreach (var code in c.Store.Where("ScanCodes", "SystemID", from).ToList())
					code["SystemID"] = to;
				foreach (var ev in c.Store.Where("DBSEvents", "DBSID", from).ToList())
					ev["DBSID"] = to;
				c.Store.Stamp("ScanCodes");
				c.Store.Stamp("DBSEvents");
			}
			return transfers.Count + " transferred";
		}
	}
}
