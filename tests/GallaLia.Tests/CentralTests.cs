using System;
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
			Assert.True(await ServerFunctions.MarkMessageProcessed(info, new[] { changed }));
			Assert.Equal(new[] { "record disabled" }, (await ServerFunctions.GetCentralMessages(info)).Select(m => m.Message));

			var satellites = new[] { new SatelliteInfo { SatelliteID = "SAT-1", Name = "North" }, new SatelliteInfo { SatelliteID = "SAT-2", Name = "South" } };
			Assert.Equal(2, await Central.ClientFunctions.SyncLocalSatelliteInfoAsync(info, satellites));
			Assert.Equal(new[] { "North", "South" }, (await Central.ClientFunctions.GetAllSatelliteInfoAsync(info)).Select(s => s.Name).OrderBy(n => n));
		}
	}
}
