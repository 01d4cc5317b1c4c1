/*
 * Tests scan codes, which map a scanned id to the system id of its holder, through adding,
 * identifying, listing, changing, deleting, expiry and a trust-wide sync. Holder ids are fresh
 * Guids, and scan ids are the first eight characters of a Guid with a letter in front, so codes
 * from different tests do not collide in the shared store. One test also expects a code that it
 * did not add to be in the store and deletes it before it ends.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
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
		public async Task ScanCodesAreAddedIdentifiedListedAndDeleted()
		{
			var info = _core.Connect();
			var holder = Guid.NewGuid().ToString();
			// Putting different letters in front of the same eight characters gives this holder
			// two distinct scan ids.
			string card = "C" + holder.Substring(0, 8), badge = "B" + holder.Substring(0, 8);

			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = card, SystemID = holder });
			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = badge, SystemID = holder });

			Assert.Equal(holder, ClientFunctions.IdentifyScanCode(info, badge).SystemID);
			// The ids are ordered before comparing because the store's row order is not relied on.
			Assert.Equal(new[] { badge, card }, ClientFunctions.GetScanCodesByUserID(info, holder).Select(s => s.ScanID).OrderBy(s => s));
			ClientFunctions.DeleteScanCode(info, card);
			var all = ClientFunctions.ListAllScanCodes(info).Select(s => s.ScanID).ToList();
			Assert.Contains(badge, all);
			Assert.DoesNotContain(card, all);
			// 04D5E6F7 is not added by this test; it must already be in the store and is deleted
			// further down.
			Assert.Contains("04D5E6F7", all);
			Assert.Equal((true, false), (ClientFunctions.CheckIfScancodeExistsByScanId(info, badge), ClientFunctions.CheckIfScancodeExistsByScanId(info, card)));

			// ChangeScanCode leaves the holder with only the given code, even though that code was
			// deleted just above.
			ClientFunctions.ChangeScanCode(info, holder, card);
			Assert.Equal(new[] { card }, ClientFunctions.GetScanCodesByUserID(info, holder).Select(s => s.ScanID));
			Assert.True(await ClientFunctions.DeleteScancodesAsync(info, new[] { card, "04D5E6F7" }));
			Assert.DoesNotContain(ClientFunctions.ListAllScanCodes(info), s => s.ScanID == card || s.ScanID == "04D5E6F7");
		}

		[Fact]
		public void ACoresScanCodeReplacesItsHoldersCodes()
		{
			var info = _core.Connect();
			string holder = Guid.NewGuid().ToString(), other = Guid.NewGuid().ToString(), tag = holder.Substring(0, 8);
			// AddScancodes adds both codes in one call and returns true on success.
			Assert.True(ClientFunctions.AddScancodes(info, new[] { new ScanInfo { ScanID = "A" + tag, SystemID = holder }, new ScanInfo { ScanID = "B" + tag, SystemID = holder } }));
			// With true as the last argument, AddScancodeCore replaces the holder's existing
			// codes, so only the new one is left.
			ClientFunctions.AddScancodeCore(info, new ScanInfo { ScanID = "C" + tag, SystemID = holder }, true);
			Assert.Equal(new[] { "C" + tag }, ClientFunctions.GetScanCodesByUserID(info, holder).Select(s => s.ScanID));

			// UpdateScanType moves an existing scan id to another holder, as IdentifyScanCode then
			// reports.
			Assert.True(ClientFunctions.UpdateScanType(info, new ScanInfo { ScanID = "C" + tag, SystemID = other }));
			Assert.Equal(other, ClientFunctions.IdentifyScanCode(info, "C" + tag).SystemID);
		}

		[Fact]
		public void TheScanCodesOfSignedOutVisitorsExpire()
		{
			var info = _core.Connect();
			string stays = Guid.NewGuid().ToString(), leaves = Guid.NewGuid().ToString();
			foreach (var id in new[] { stays, leaves })
			{
				// Both visitors are signed in and given a code before one is signed out;
				// SignVisitorOut needs only the VisitorID.
				ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = id, VisitorName = "Expiry Test" } });
				ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = "X" + id.Substring(0, 8), SystemID = id });
			}
			ClientFunctions.SignVisitorOut(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = leaves } });

			// ExpireScanCodes answers OK under the response key and is expected to remove only the
			// signed-out visitor's code.
			Assert.Equal("OK", ClientFunctions.ExpireScanCodes(info)["response"]);
			var holders = ClientFunctions.ListAllScanCodes(info).Select(s => s.SystemID).ToList();
			Assert.Contains(stays, holders);
			Assert.DoesNotContain(leaves, holders);
		}

		[Fact]
		public async Task TheTrustsScanCodesAreThoseItsSitesSyncedCentrally()
		{
			var info = _core.Connect();
			var tag = Guid.NewGuid().ToString().Substring(0, 8);
			// Codes synced through the central server function count as trust codes, while a code
			// added locally for the same system id does not.
			Assert.True(await GallaLia.Central.ServerFunctions.SyncScancodesAsync(info, new[] { new ScanInfo { ScanID = "T" + tag, SystemID = "S-2001" }, new ScanInfo { ScanID = "U" + tag, SystemID = "S-2002" } }));
			ClientFunctions.AddScanCode(info, new ScanInfo { ScanID = "L" + tag, SystemID = "S-2001" });
			var trust = ClientFunctions.GetTrustScanCodes(info).Select(s => s.ScanID).ToList();
			Assert.Contains("T" + tag, trust);
			Assert.Contains("U" + tag, trust);
			Assert.DoesNotContain("L" + tag, trust);
		}
	}
}
