/*
 * Checks that the licences in the seed can be read but not extended. Imports and update requests
 * are refused and leave the list unchanged. Enabling RFID or barcode use on cores fails, while
 * disabling both succeeds and leaves both flags false.
 */
using System;
using System.Linq;
using System.Net;
using GallaLia.Core;
using Xunit;
using LicenceUpdates = GallaLia.System.LicencingFunctions;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class LicenceTests
	{
		readonly CoreStandIn _core;
		public LicenceTests(CoreStandIn core) => _core = core;

		[Fact]
		public void HeldLicencesAreListedAndNoneCanBeAddedOrSwitchedOn()
		{
			var info = _core.Connect();
			var held = ClientFunctions.GetLicences(info);
			// The seed holds one licence whose expiry has already passed and lacks the licence the
			// import below asks for.
			Assert.Contains(held, l => l.Description == "NorleTra Advanced Trip Management" && l.ExpiryDate < DateTime.Today);
			Assert.DoesNotContain(held, l => l.Description == "NorleTra Anywhere");
			// IsNorletraOne is false for the seeded site.
			Assert.False(ClientFunctions.IsNorletraOne(info));

			Assert.Contains("Refused", ClientFunctions.ImportLicences(info, "NorleTra Anywhere until 2099-12-31\nNorleTra RFID until 2099-12-31"));
			// UpdateLicences returns a task; its "response" value starts with "Refused".
			Assert.StartsWith("Refused", LicenceUpdates.UpdateLicences(info).Result["response"]);
			// Descriptions must match in the same order after both refusals.
			Assert.Equal(held.Select(l => l.Description), ClientFunctions.GetLicences(info).Select(l => l.Description));

			var cores = new[] { RegistrationFunctions.Register(info, "HW-L1", "Gate", "Main Reception").ID, RegistrationFunctions.Register(info, "HW-L2", "Hall", "Sports Hall").ID };
			// Enabling either feature on these cores is refused with WebException, while disabling
			// below returns true.
			Assert.Throws<WebException>(() => LicencingFunctions.EnableRFIDInUseCoresByIDAsync(info, cores));
			Assert.Throws<WebException>(() => LicencingFunctions.EnableBarcodeInUseCoresByIDAsync(info, cores));
			Assert.True(LicencingFunctions.DisableRFIDInUseCoresByIDAsync(info, cores) && LicencingFunctions.DisableBarcodeInUseCoresByIDAsync(info, cores));
			// RFIDInUse and BarcodeInUse are nullable, so the expected tuple is cast to bool? to
			// compare equal.
			Assert.All(cores.Select(id => RegistrationFunctions.GetRegisteredCoreByID(info, id)), core => Assert.Equal(((bool?)false, (bool?)false), (core.RFIDInUse, core.BarcodeInUse)));
		}
	}
}
