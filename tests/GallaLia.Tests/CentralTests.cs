using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Central;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class CentralTests
	{
		/// <summary>
		/// Injected by xUnit as the "Core" collection fixture, because the class implements no
		/// class-fixture interface.
		/// </summary>
		readonly CoreStandIn _core;
		public CentralTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task CentralMessagesStayUntilProcessedAndSatellitesSync()
		{
			var info = _core.Connect();
			var changed = Guid.NewGuid();
			Assert.True(await ServerFunctions.CreateMessage(info, new[]
			{
				new NorleTraCentralMessage { ID = changed.ToString(), SatelliteID = "SAT-1", Message = "record changed", CreatedDate = DateTime.Now },
				new NorleTraCentralMessage { ID = Guid.NewGuid().ToString(), SatelliteID = "SAT-2", Message = "record disabled", CreatedDate = DateTime.Now },
			}));
			// Only the SAT-1 message is marked processed, so the exact-list check below expects
			// the SAT-2 message alone to remain.
			Assert.True(await ServerFunctions.MarkMessageProcessed(info, new[] { changed }));
			Assert.Equal(new[] { "record disabled" }, (await ServerFunctions.GetCentralMessages(info)).Select(m => m.Message));

			var satellites = new[] { new SatelliteInfo { SatelliteID = "SAT-1", Name = "North" }, new SatelliteInfo { SatelliteID = "SAT-2", Name = "South" } };
			// The sync reports how many satellites it wrote: two here.
			Assert.Equal(2, await Central.ClientFunctions.SyncLocalSatelliteInfoAsync(info, satellites));
			Assert.Equal(new[] { "North", "South" }, (await Central.ClientFunctions.GetAllSatelliteInfoAsync(info)).Select(s => s.Name).OrderBy(n => n));
		}

		[Fact]
		public async Task TheSiteKnowsItsSatelliteAndSyncedRecordsComeBackToOthers()
		{
			// Status is called before Connect and with only a base URL, so it must answer without
			// a token.
			Assert.True(await ServerFunctions.StatusAsync(new NetworkInfo { baseUrl = _core.BaseUrl }));
			var info = _core.Connect();
			Assert.True(await Central.ClientFunctions.CreateLocalSatelliteInfoAsync(info, "North"));
			var own = Central.ClientFunctions.CollectLocalSatelliteInfo(info);
			own.Name = "North campus";
			Assert.True(await Central.ClientFunctions.UpdateLocalSatelliteInfoAsync(info, own));
			Assert.Equal("North campus", (await Central.ClientFunctions.CollectLocalSatelliteInfoAsync(info)).Name);

			// Set one second back so that records stamped with DateTime.Now during this test fall
			// inside the range.
			var since = DateTime.Now.AddSeconds(-1);
			var ids = new[] { Guid.NewGuid().ToString(), Guid.NewGuid().ToString() };
			Assert.True(ServerFunctions.SyncDBSRecords(info, ids.Select(id => new DBSExtendedRecord { BasicDetails = new DBSRecord { ID = id, FirstName = "Ann" } })));
			// Asked with an unrelated satellite ID, both synced records are returned, whatever
			// their order.
			Assert.Equal(ids.OrderBy(i => i), (await ServerFunctions.CollectDBSRecordsAsync(info, since, Guid.NewGuid())).Select(r => r.BasicDetails.ID).OrderBy(i => i));
			// Asked as the site's own satellite, nothing is returned, so records are only handed
			// to other satellites.
			Assert.Empty(await ServerFunctions.CollectDBSRecordsAsync(info, since, Guid.Parse(own.SatelliteID)));
			await Central.ClientFunctions.GetDbsRecordAsync(info, ids[0], true);
			Assert.Equal("Ann", ClientFunctions.GetExtendedDBSRecord(info, ids[0]).BasicDetails.FirstName);
			// Only ids[0] was fetched from central just above, so it is the one id expected among
			// records not created locally.
			Assert.Equal(new[] { Guid.Parse(ids[0]) }, await Central.ClientFunctions.CollectLocalDbsIdsAsync(info, createdLocally: false));
			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = "C" + ids[0], SystemID = ids[0] });
			Assert.Contains("C" + ids[0], (await Central.ClientFunctions.CollectLocalScaninfoAsync(info, scancodeCreatedFrom: since)).Select(s => s.ScanID));
		}

		[Fact]
		public async Task RejectedRecordsStayUntilResolvedAndRemoved()
		{
			var info = _core.Connect();
			Assert.True(await Central.ClientFunctions.InsertCentralRejectedRecords(info, new List<CentralRejectedRecord>
			{
				new CentralRejectedRecord { CentralID = "R-1", RecordType = "DBS", Reason = "duplicate" },
				new CentralRejectedRecord { CentralID = "R-2", RecordType = "DBS", Reason = "no name" },
			}));
			await Central.ClientFunctions.ResolveCentralRejectedRecords(info, new List<string> { "R-1" });
			Assert.Equal(new[] { "R-1" }, await Central.ClientFunctions.GetCentralResolvedRecordIds(info));
			// Removal returns the ids it removed, which are exactly the resolved ones; R-2 is left
			// in the rejected data.
			Assert.Equal(new[] { "R-1" }, await Central.ClientFunctions.RemoveCentralResolvedRecords(info));
			Assert.Equal(new[] { "R-2" }, Central.ClientFunctions.GetCentralRejectedRecordData(info).Select(r => r.CentralID));
		}

		[Fact]
		public void AMessageInsertedForTheSitesSatelliteIsReadByIt()
		{
			var info = _core.Connect();
			var own = Central.ClientFunctions.CollectLocalSatelliteInfo(info)?.SatelliteID;
			Assert.True(Central.ClientFunctions.InsertCentralSatelliteMessage(info, "DisableRecord", new { ID = "S-2003" }, own));
			Assert.True(Central.ClientFunctions.InsertCentralSatelliteMessage(info, "EnableRecord", new { ID = "S-2002" }, own));
			// Each message is stored as JSON with actionType and payload, addressed to the site's
			// satellite, and read back in insertion order.
			Assert.Equal(new[] { (own, "{\"actionType\":\"DisableRecord\",\"payload\":{\"ID\":\"S-2003\"}}"), (own, "{\"actionType\":\"EnableRecord\",\"payload\":{\"ID\":\"S-2002\"}}") },
				Central.ClientFunctions.GetCentralSatelliteMessages(info).Select(m => (m.SatelliteID, m.Message)));
			Assert.True(Central.ClientFunctions.DeleteCentralSatelliteMessages(info));
			Assert.Empty(Central.ClientFunctions.GetCentralSatelliteMessages(info));
		}
	}
}
