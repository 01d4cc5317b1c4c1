using System;
using System.Linq;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class ScanCodeTests
	{
		readonly CoreStandIn _core;
		public ScanCodeTests(CoreStandIn core) => _core = core;

		[Fact]
		public void ScanCodesAreAddedIdentifiedListedAndDeleted()
		{
			var info = _core.Connect();
			var holder = Guid.NewGuid().ToString();
			string card = "C" + holder.Substring(0, 8), badge = "B" + holder.Substring(0, 8);

			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = card, SystemID = holder });
			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = badge, SystemID = holder });

			Assert.Equal(holder, ClientFunctions.IdentifyScanCode(info, badge).SystemID);
			Assert.Equal(new[] { badge, card }, ClientFunctions.GetScanCodesByUserID(info, holder).Select(s => s.ScanID).OrderBy(s => s));
			ClientFunctions.DeleteScanCode(info, card);
			var all = ClientFunctions.ListAllScanCodes(info).Select(s => s.ScanID).ToList();
			Assert.Contains(badge, all);
			Assert.DoesNotContain(card, all);
			Assert.Contains("04D5E6F7", all);
			Assert.Equal((true, false), (ClientFunctions.CheckIfScancodeExistsByScanId(info, badge), ClientFunctions.CheckIfScancodeExistsByScanId(info, card)));
		}
	}
}
