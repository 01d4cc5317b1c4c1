/*
 * Tests personnel records through adding singly and in bulk, listing by kind and by change time,
 * sign-in and sign-out events and the last activity they leave on the record, photos,
 * fingerprints, face data, reasons, absences, email checks and trust lookups. Person builds each
 * record with the same surname and enabled, varying only the first name, the staff flag and an
 * optional user, so tests find their own rows by the ids the add calls return. Most assertions use
 * Contains or DoesNotContain because records from other tests in the shared collection stay in the
 * store. Tests with events use fixed days of their own so their date-window queries do not pick up
 * events written at the current time.
 */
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

		/// <summary>
		/// EnableRecord is set so every record counts as enabled in listings that filter on it; a
		/// user passed in is stored with the record, as the first test reads back.
		/// </summary>
		static DBSExtendedRecord Person(string first, bool staff, NorleTraUser user = null) =>
			new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = first, Surname = "Test", MemberOfStaff = staff, EnableRecord = true }, UserInfo = user };

		[Fact]
		public void StaffRecordsAreAddedWithTheirUserListedByKindAndDeleted()
		{
			var info = _core.Connect();
			// Starting the change window one second early, and ending it one second late, leaves
			// room for clock resolution around the add calls.
			var from = DateTime.Now.AddSeconds(-1);

			// AddDBSRecord returns the generated id under ID.
			var teacherId = ClientFunctions.AddDBSRecord(info, Person("Hana", true, new NorleTraUser { UserName = "htest", Email = "h.test@school.example" }))["ID"];
			var contractorId = ClientFunctions.AddDBSRecord(info, Person("Ivo", false))["ID"];

			Assert.Equal("htest", ClientFunctions.GetExtendedDBSRecord(info, teacherId).UserInfo.UserName);
			// With only the first flag set, the listing includes the staff member and leaves out
			// the non-staff record.
			var staff = ClientFunctions.GetExtendedDBSRecords(info, true, false, false).Select(r => r.BasicDetails.ID).ToList();
			Assert.Contains(teacherId, staff);
			Assert.DoesNotContain(contractorId, staff);
			var changed = ClientFunctions.GetDBSChanged(info, from, DateTime.Now.AddSeconds(1)).Select(r => r.ID).ToList();
			Assert.Contains(teacherId, changed);
			Assert.Contains(contractorId, changed);
			ClientFunctions.DeleteDBSRecord(info, contractorId);
			// All three flags are set here, so the contractor's absence shows the deletion rather
			// than a filter.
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

			// The events are ordered by time before comparing because the store's order is not
			// relied on.
			Assert.Equal(new[] { "IN", "OUT" }, ClientFunctions.GetDBSEvents(info, outId, day, day.AddDays(1)).OrderBy(e => e.EventDateTime).Select(e => e.EventType));
			// A record counts as signed in by its last event, so outId, whose last event is OUT,
			// is left out.
			var signedIn = ClientFunctions.GetDBSCurrentlySignedIn(info).Select(d => d.ID).ToList();
			Assert.Contains(inId, signedIn);
			Assert.DoesNotContain(outId, signedIn);
			var left = ClientFunctions.GetBasicDBSRecord(info, outId);
			// The record carries its last event's type, location and time as its last activity.
			Assert.Equal(("OUT", "Car Park", day.AddHours(16)), (left.LastActivity, left.LastEventLocation, left.LastActivityDate));
		}

		[Fact]
		public async Task StaffAddedInBulkKeepTheirPhotoAndARepeatedEventNeedsTheOverride()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 5, 7);
			var lia = Person("Lia", true);
			var mo = Person("Mo", true);
			(lia.BasicDetails.ID, mo.BasicDetails.ID) = (Guid.NewGuid().ToString(), Guid.NewGuid().ToString());
			// The ids are set before the bulk add and the test refers to the records by them
			// afterwards, since AddDBSRecordsAsync returns only a success flag.
			Assert.True(await ClientFunctions.AddDBSRecordsAsync(info, new[] { lia, mo }));
			ClientFunctions.ReplaceDBSImage(info, mo.BasicDetails.ID, "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg==");
			// Only mo is given an image, so lia's GetDBSImage returns null, while mo's reads back
			// with Width 1.
			Assert.Null(ClientFunctions.GetDBSImage(info, lia.BasicDetails.ID));
			Assert.Equal(1, ClientFunctions.GetDBSImage(info, mo.BasicDetails.ID).Width);

			var signIn = new DBSEvent { DBSID = lia.BasicDetails.ID, EventType = "IN", EventDateTime = day.AddHours(8), Loc = "Staff Entrance" };
			ClientFunctions.AddDBSEvent(info, signIn, false);
			signIn.EventDateTime = day.AddHours(9);
			// A second IN without the override is refused with Already IN and not stored.
			Assert.Equal("Already IN", ClientFunctions.AddDBSEvent(info, signIn, false)["response"]);
			ClientFunctions.AddDBSEvent(info, signIn, true);
			// Passing true stores the repeated IN, so the day holds the original and the forced
			// event, two in all.
			Assert.Equal(2, (await ClientFunctions.GetDBSEventsAsync(info, lia.BasicDetails.ID, day, day.AddDays(1))).Count);
			// CheckDBSEventStatus reports the location of the last stored event under
			// LastEventLocation.
			Assert.Equal("Staff Entrance", ClientFunctions.CheckDBSEventStatus(info, lia.BasicDetails.ID)["LastEventLocation"]);
		}

		[Fact]
		public async Task EventsAreListedByKindAndSiteAndEvacAssistanceIsSet()
		{
			var info = _core.Connect();
			var day = new DateTime(2031, 6, 2);
			var teacher = ClientFunctions.AddDBSRecord(info, Person("Lia", true))["ID"];
			var guest = ClientFunctions.AddDBSRecord(info, Person("Mo", false))["ID"];
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = teacher, EventType = "IN", EventDateTime = day.AddHours(8) });
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = teacher, EventType = "OUT", EventDateTime = day.AddHours(9), Site = Guid.NewGuid().ToString() });
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = guest, EventType = "IN", EventDateTime = day.AddHours(10) });

			// With only the first flag set, one IN is returned out of the three events; the
			// teacher's OUT differs by carrying a Site and the guest's IN by not being staff.
			Assert.Equal(new[] { "IN" }, ClientFunctions.GetAllDbsEvents(info, day, day.AddDays(1), true, false, false, false).Select(e => e.EventType));
			// With the second and fourth flags also set, the async call returns all three events
			// of the day.
			Assert.Equal(3, (await ClientFunctions.GetAllDbsEventsAsync(info, day, day.AddDays(1), true, true, false, true)).Count);
			// GetDbsEvents takes the record id last and returns only that record's events in the
			// window.
			Assert.Equal(new[] { guest }, (await ClientFunctions.GetDbsEvents(info, day, day.AddDays(1), guest)).Select(e => e.DBSID));
			// UpdateEvacAssistForDBSRecord returns true, and the flag is then set on the stored
			// record.
			Assert.True(await ClientFunctions.UpdateEvacAssistForDBSRecord(info, guest, true));
			Assert.True(ClientFunctions.GetBasicDBSRecord(info, guest).EvacAssistance);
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
			// The fingerprint data is matched as given and identifies the record it was stored
			// against.
			Assert.Equal(bo, ClientFunctions.IdentifyUserBasedOnFingerPrint(info, "bo-left").UserID);
			Assert.Equal(2, ClientFunctions.ListFingerprints(info, ann).Count);
			// DeleteFingerPrint takes the user id rather than a print, and ann's right print then
			// fails to identify.
			ClientFunctions.DeleteFingerPrint(info, ann);
			Assert.False(ClientFunctions.IdentifyUserBasedOnFingerPrint(info, "ann-right").Identified);

			// Disabling bo drops it from the enabled listing and changes its last-modified date,
			// which puts it among the records modified since the start of today.
			await PersonnelUserFunctions.TogglePersonnelRecordEnabledValue(info, Guid.Parse(bo), false);
			var enabled = ClientFunctions.GetBasicDBSDetails(info, true, true, false, false).Select(d => d.ID).ToList();
			Assert.Contains(ann, enabled);
			Assert.DoesNotContain(bo, enabled);
			Assert.Contains(bo, ClientFunctions.ObtainExtendedDBSRecordsByDateLastModified(info, false, true, DateTime.Today).Select(r => r.BasicDetails.ID));
		}

		[Fact]
		public async Task AStaffRecordWithoutBasicDetailsIsRefusedWithItsMessage()
		{
			// The bulk add rejects a record with no BasicDetails by throwing
			// DatastoreInternalException.
			var refused = await Assert.ThrowsAsync<Exceptions.DatastoreInternalException>(() => ClientFunctions.AddDBSRecordsAsync(_core.Connect(), new[] { new DBSExtendedRecord() }));
			// The message names the call and the part it needs.
			Assert.Equal("AddDBSRecord needs BasicDetails", refused.Message);
		}

		[Fact]
		public void StaffAbsentOrStillSignedInOnADayAndTheReasonsTheyGave()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 5, 9);
			var early = ClientFunctions.AddDBSRecord(info, Person("Eve", true))["ID"];
			var late = ClientFunctions.AddDBSRecord(info, Person("Lou", true))["ID"];
			var away = ClientFunctions.AddDBSRecord(info, Person("Abe", true))["ID"];
			ClientFunctions.AddReason(info, new Reason { Description = "Training" });
			// early signs in and out, late signs in only and away has no events; both IN events
			// give Dentist as their reason and the OUT event an empty one.
			foreach (var (id, type, hour) in new[] { (early, "IN", 8), (early, "OUT", 16), (late, "IN", 9) })
				ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = id, EventType = type, EventDateTime = day.AddHours(hour), Loc = "Staff Entrance", Reason = type == "IN" ? "Dentist" : "" });

			// Reasons are counted over the events in the day range: Dentist counts two, and
			// Training, added with AddReason but used by no event, counts zero.
			var frequencies = ClientFunctions.GetDBSReasonFrequencies(info, day, day);
			Assert.Equal((2, 0), (frequencies["Dentist"], frequencies["Training"]));
			// away has no events that day and is listed as absent; late signed in and is not.
			var absent = ClientFunctions.GetDBSAbsences(info, day).Select(d => d.ID).ToList();
			Assert.Contains(away, absent);
			Assert.DoesNotContain(late, absent);
			// Only early and late are compared, since records from other tests may also still be
			// signed in that day; late never signed out.
			Assert.Equal(new[] { late }, ClientFunctions.GetStayedSignedInDBS(info, day).Select(d => d.ID).Where(id => id == early || id == late));
			// GetDBSEventsImg returns late's single IN event for the day.
			Assert.Equal("IN", Assert.Single(ClientFunctions.GetDBSEventsImg(info, late, day, day)).EventType);
		}

		[Fact]
		public void EvacuationGroupsAndEmailAddressesInUseAreFoundAmongStaff()
		{
			var info = _core.Connect();
			var from = DateTime.Now.AddSeconds(-1);
			var ned = Person("Ned", true);
			(ned.BasicDetails.EvacuationGroup, ned.BasicDetails.EmailAddress) = ("Music", "ned.test@school.example");
			// The evacuation group and email address are set on the record before it is added.
			var nedId = ClientFunctions.AddDBSRecord(info, ned)["ID"];

			// LastDBSTableUpdate moves forward when a record is added, so it is at least the time
			// taken before the add.
			Assert.True(ClientFunctions.LastDBSTableUpdate(info) >= from);
			var groups = ClientFunctions.GetAllUniqueEvacGroups(info);
			Assert.Contains("Music", groups);
			// Science is not added here; it is expected from records already in the store.
			Assert.Contains("Science", groups);
			// IsEmailInUse leaves out the record whose id is passed second: checked against
			// another id the address is in use by ned's record, checked against ned's own id it is
			// not.
			var used = ClientFunctions.IsEmailInUse(info, "ned.test@school.example", "S-2001");
			Assert.Equal(("True", nedId), (used["InUse"], used["DBSID"]));
			Assert.Equal("False", ClientFunctions.IsEmailInUse(info, "ned.test@school.example", nedId)["InUse"]);
		}

		[Fact]
		public void SignedInPersonnelAndTheDaysFaceDataAreListed()
		{
			var info = _core.Connect();
			var inId = ClientFunctions.AddDBSRecord(info, Person("Noa", true))["ID"];
			var outId = ClientFunctions.AddDBSRecord(info, Person("Oli", false))["ID"];
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = inId, EventType = "IN", EventDateTime = DateTime.Now, Loc = "Reception" });
			ClientFunctions.AddDBSEvent(info, new DBSEvent { DBSID = outId, EventType = "OUT", EventDateTime = DateTime.Now, Loc = "Reception" });
			// Signed-in personnel are judged by the last event, so the record whose last event is
			// OUT is left out.
			var signedIn = ClientFunctions.GetSignedInPersonnel(info).Select(d => d.ID).ToList();
			Assert.Contains(inId, signedIn);
			Assert.DoesNotContain(outId, signedIn);

			var day = new DateTime(2028, 4, 3);
			ClientFunctions.AddFaceData(info, new FaceData { UserID = inId, Data = "noa-face", DateAdded = day.AddHours(9) });
			ClientFunctions.AddFaceData(info, new FaceData { UserID = outId, Data = "oli-face", DateAdded = day.AddDays(1) });
			// GetFaceDataByDate matches on the day of DateAdded, so the entry dated the next day
			// is not returned.
			Assert.Equal(new[] { inId }, ClientFunctions.GetFaceDataByDate(info, day).Select(f => f.UserID));
		}

		[Fact]
		public void TrustPersonnelRecordsAndTheLastTrustUpdateAreRead()
		{
			var info = _core.Connect();
			var before = DateTime.Now.AddSeconds(-1);
			ClientFunctions.AddTrust(info, new Trust { ID = "T-9", Name = "East Academies" });
			ClientFunctions.DeleteTrust(info, "T-9");
			// Adding and deleting a trust moves the last trust update time into this window.
			Assert.InRange(ClientFunctions.GetLastTrustUpdate(info), before, DateTime.Now.AddSeconds(1));
			// S-2001 and S-2003 are not added here; the trust lookups rely on personnel records
			// already in the store.
			Assert.Equal("Okafor", ClientFunctions.GetPersonnelRecordForTrust(info, "S-2001").Surname);
			Assert.Equal("Contractor", ClientFunctions.GetPersonnelRecordForTrust(info, "S-2003").StaffPosition);
		}
	}
}
