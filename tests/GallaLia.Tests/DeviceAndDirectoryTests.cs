using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using GallaLia.Exceptions;
using GallaLia.Health;
using GallaLia.Visitors;
using SelvoNia.Passport;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class DeviceAndDirectoryTests
	{
		readonly CoreStandIn _core;
		public DeviceAndDirectoryTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task PassportContactsQuickScansAndHealthDeclinesAreServed()
		{
			var info = _core.Connect();
			var contacts = PassportFunctions.GetPupilAssociationDetailsForVisitor(info, "ruth.hart@home.example");
			// The seed links this email to two pupils; comparing sequences also fixes the order
			// they are returned in.
			Assert.Equal(new[] { "P-1001", "P-1003" }, contacts.Select(c => c.PupilID));

			// The room set here is what GetQuickScan later returns as LessonScanRooms.
			await QuickScan.UpdateQuickscanRoom(info, "QS-A1", "Lab 3");
			QuickScan.ApproveQuickScan(info, "QS-A1");
			var approved = QuickScan.GetQuickScan(info, "QS-A1");
			Assert.True(approved.DeviceApproved);
			Assert.Equal("Lab 3", approved.LessonScanRooms);
			Assert.False(QuickScan.GetQuickScan(info, "QS-B2").DeviceApproved);
			QuickScan.RemoveQuickScan(info, "QS-B2");
			// Once removed, reading the device raises DatastoreInternalException rather than
			// returning null.
			Assert.Throws<DatastoreInternalException>(() => QuickScan.GetQuickScan(info, "QS-B2"));
			QuickScan.SetQuestionsEnabled(info, "QS-A1", true);
			// After the removal only the approved device remains, now with questions enabled.
			Assert.Equal(new[] { ("QS-A1", true) }, QuickScan.GetQuickScans(info).Select(q => (q.HardwareId, q.QuestionsEnabled)));

			// Both health declines answer with "OK" under the "response" key.
			Assert.Equal("OK", DeclarationFunctions.PrebookedHealthDeclineOnCore(info, "Reception", "PB-4001")["response"]);
			Assert.Equal("OK", DeclarationFunctions.VisitorHealthDeclineOnCore(info, "Reception")["response"]);

			await PassportFunctions.SendPassportInvitationEmail(info, RecordType.PupilContact, "k.benn@home.example");
			// ToLookup groups pupil names by whether an invitation was sent; indexing a lookup
			// with a key that has no entries gives an empty sequence, not an exception.
			var invited = (await PassportFunctions.GetPupilContactsInvitationStatus(info)).ToLookup(s => s.Sent, s => s.PupilName);
			Assert.Equal(new[] { "Oliver Benn" }, invited[true]);
			// The pupils not invited stay in the false group, in the server's order.
			Assert.Equal(new[] { "Amelia Hart", "Isla Moor" }, invited[false]);
			Assert.Equal("Lena Frost", VisitorFunctions.ValidateNhsCovidPass(info, "HC1:NCFOXN%TS3DH3ZSUZK+.V0ETD%65NL-AH-R6IOO6+IDOEZLDX0K/TUVM7SQ76+7")["Name"]);
			// Results are string dictionaries, so validity comes back as the text "False" rather
			// than a bool.
			Assert.Equal("False", VisitorFunctions.ValidateNhsCovidPass(info, "HC1:6BFOXN%TSMAHN-HWWK2RL99TEZP3Z9M52N651WGRJPTWG%E5EM5K:3")["Valid"]);
		}

		[Fact]
		public void DirectorySignInGivesATokenForUsersAndFieldMappings()
		{
			var info = _core.Connect();
			// PerformADAuth takes the base URL and the directory credentials directly instead of a
			// NetworkInfo, and a wrong password surfaces as WebException.
			Assert.Throws<WebException>(() => ActiveDirectory.PerformADAuth(_core.BaseUrl, "gokafor", "wrong"));
			// The directory token replaces the site token, so every call below runs as the
			// directory user.
			info.securityToken = ActiveDirectory.PerformADAuth(_core.BaseUrl, "gokafor", "Ad-Pass-1");
			Assert.Equal("gokafor", ClientFunctions.GetUserNameFromToken(info));
			// The directory user is linked to the seed personnel record S-2001.
			Assert.Equal("S-2001", ClientFunctions.GetUser(info).DBSID);
			Assert.Equal(new[] { "OU=Staff,DC=school,DC=example" }, ClientFunctions.GetOrganisationalUnits(info));

			var users = ActiveDirectory.GetADUsers(info, "OU=Staff,DC=school,DC=example");
			Assert.Equal(new[] { "Grace Okafor", "Tom Reyes" }, users.Select(u => u.DisplayName));
			// An organisational unit with no users gives an empty list rather than an error.
			Assert.Empty(ActiveDirectory.GetADUsers(info, "OU=Governors,DC=school,DC=example"));

			ClientFunctions.AddADMapping(info, "mail", "EmailAddress");
			ClientFunctions.AddADMapping(info, "title", "StaffPosition");
			ClientFunctions.DeleteADMapping(info, "title");
			// Deleting by the directory attribute removes only that mapping; the result maps
			// directory attribute to record field.
			Assert.Equal(new Dictionary<string, string> { ["mail"] = "EmailAddress" }, ClientFunctions.ListADMappings(info));
		}

		[Fact]
		public void QuickScansAreListedAndOnlyANamedOneIsChangedOrDeleted()
		{
			var info = _core.Connect();
			// Both client wrappers list the same devices, so their counts must match.
			Assert.Equal(QuickScan.GetQuickScans(info).Count(), ClientFunctions.GetQuickScans(info).Count);
			// Deleting a device ID the server does not hold is refused with WebException.
			Assert.Throws<WebException>(() => ClientFunctions.DeleteQuickScan(info, "QS-none"));
			// GallaLia's UpdateQS sends its QuickScan class, which has no fields: no device is named
			var refused = Assert.Throws<WebException>(() => ClientFunctions.UpdateQS(info, new QuickScan()));
			Assert.Equal(HttpStatusCode.InternalServerError, ((HttpWebResponse)refused.Response).StatusCode);
		}
	}
}
