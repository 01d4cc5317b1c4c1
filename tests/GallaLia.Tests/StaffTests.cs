using System;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.People;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class StaffTests
	{
		readonly CoreStandIn _core;
		public StaffTests(CoreStandIn core) => _core = core;

		static DBSExtendedRecord Person(string first, bool staff, NorleTraUser user = null) =>
			new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = first, Surname = "Test", MemberOfStaff = staff, EnableRecord = true }, UserInfo = user };

		[Fact]
		public void StaffRecordsAreAddedWithTheirUserListedByKindAndDeleted()
		{
			var info = _core.Connect();
			var from = DateTime.Now.AddSeconds(-1);

			var teacherId = ClientFunctions.AddDBSRecord(info, Person("Hana", true, new NorleTraUser { UserName = "htest", Email = "h.test@school.example" }))["ID"];
			var contractorId = ClientFunctions.AddDBSRecord(info, Person("Ivo", false))["ID"];

			Assert.Equal("htest", ClientFunctions.GetExtendedDBSRecord(info, teacherId).UserInfo.UserName);
			var staff = ClientFunctions.GetExtendedDBSRecords(info, true, false, false).Select(r => r.BasicDetails.ID).ToList();
			Assert.Contains(teacherId, staff);
			Assert.DoesNotContain(contractorId, staff);
			var changed = ClientFunctions.GetDBSChanged(info, from, DateTime.Now.AddSeconds(1)).Select(r => r.ID).ToList();
			Assert.Contains(teacherId, changed);
			Assert.Contains(contractorId, changed);
			ClientFunctions.DeleteDBSRecord(info, contractorId);
			Assert.DoesNotContain(contractorId, ClientFunctions.GetExtendedDBSRecords(info, true, true, true).Select(r => r.BasicDetails.ID));
		}

		[Fact]
		public void SignInEventsAreStoredAndCarriedOntoTheRecord()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 5, 6);
			var inId = ClientFunctions.AddDBSRecord(info, Person("Jo", true))["ID"];
			var outId = ClientFunctions.AddDBSRecord(info, Person("Kai", true))["ID"];

			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = inId, EventType = "IN", EventDateTime = day.AddHours(8), Loc = "Staff Entrance" });
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = outId, EventType = "IN", EventDateTime = day.AddHours(8.5), Loc = "Staff Entrance" });
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = outId, EventType = "OUT", EventDateTime = day.AddHours(16), Loc = "Car Park" });

			Assert.Equal(new[] { "IN", "OUT" }, ClientFunctions.GetDBSEvents(info, outId, day, day.AddDays(1)).OrderBy(e => e.EventDateTime).Select(e => e.EventType));
			var signedIn = ClientFunctions.GetDBSCurrentlySignedIn(info).Select(d => d.ID).ToList();
			Assert.Contains(inId, signedIn);
			Assert.DoesNotContain(outId, signedIn);
			var left = ClientFunctions.GetBasicDBSRecord(info, outId);
			Assert.Equal(("OUT", "Car Park", day.AddHours(16)), (left.LastActivity, left.LastEventLocation, left.LastActivityDate));
		}

		[Fact]
		public async Task FingerprintsIdentifyTheirOwnerAndPersonnelFlagsAreSet()
		{
			var info = _core.Connect();
			var ann = ClientFunctions.AddDBSRecord(info, Person("Ann", true))["ID"];
			var bo = ClientFunctions.AddDBSRecord(info, Person("Bo", false))["ID"];

			ClientFunctions.AddFingerPrint(info, new FingerPrintInfo { UserID = ann, FPData = "ann-left" });
			ClientFunctions.AddFingerPrint(info, new FingerPrintInfo { UserID = ann, FPData = "ann-right" });
			ClientFunctions.AddFingerPrint(info, new FingerPrintInfo { UserID = bo, FPData = "bo-left" });
			Assert.Equal(bo, ClientFunctions.IdentifyUserBasedOnFingerPrint(info, "bo-left").UserID);
			Assert.Equal(2, ClientFunctions.ListFingerprints(info, ann).Count);
			ClientFunctions.DeleteFingerPrint(info, ann);
			Assert.False(ClientFunctions.IdentifyUserBasedOnFingerPrint(info, "ann-right").Identified);

			await PersonnelUserFunctions.TogglePersonnelRecordEnabledValue(info, Guid.Parse(bo), false);
			var enabled = ClientFunctions.GetBasicDBSDetails(info, true, true, false, false).Select(d => d.ID).ToList();
			Assert.Contains(ann, enabled);
			Assert.DoesNotContain(bo, enabled);
			Assert.Contains(bo, ClientFunctions.ObtainExtendedDBSRecordsByDateLastModified(info, false, true, DateTime.Today).Select(r => r.BasicDetails.ID));
		}
	}
}
