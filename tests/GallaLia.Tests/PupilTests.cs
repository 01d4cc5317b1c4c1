/*
 * Integration tests for the pupil-tracking client calls in ClientFunctions and
 * ExtendedPupilFunctions: pupils, pupil events, clubs, recurring clubs, groups, destinations,
 * trips, and a person's diet, medical and contact records. Each test gets a connection from the
 * injected core object, writes data through the client functions, then reads it back and checks
 * the results. The tests share one core, so earlier tests may have written other records. For that
 * reason they use fresh GUID pupil IDs and check with Contains, DoesNotContain or a
 * predicate-filtered Single instead of comparing whole lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using GallaLia.People;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>
	/// Every class in the xUnit "Core" collection receives the same fixture instance and runs one
	/// at a time, so records stored by one test are still there for the next.
	/// </summary>
	[Collection("Core")]
	public class PupilTests
	{
		/// <summary>
		/// Created once by xUnit for the collection and handed to the constructor; each test calls
		/// Connect on it to get its connection info.
		/// </summary>
		readonly CoreStandIn _core;
		public PupilTests(CoreStandIn core) => _core = core;

		/// <summary>
		/// Each call gets a new GUID as its PupilID, so pupils created by different tests or runs
		/// never share an ID. Every pupil starts enabled, in form 8D, with surname Test.
		/// </summary>
		static PupilRecord Pupil(string first) => new PupilRecord { PupilID = Guid.NewGuid().ToString(), FirstName = first, Surname = "Test", Form = "8D", RecordEnabled = true };

		[Fact]
		public void PupilEventsAreStoredByPupilAndDisabledPupilsLeaveTheList()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 2, 3);
			var lily = Pupil("Lily");
			var max = Pupil("Max");

			ClientFunctions.AddPupilRecord(info, lily);
			ClientFunctions.AddPupilRecord(info, max);
			ClientFunctions.AddPupilEvents(info, new List<PupilEvent>
			{
				new PupilEvent { PupilID = lily.PupilID, EventType = "IN", EventDateTime = day.AddHours(8.5), LocID = "Main Reception" },
				new PupilEvent { PupilID = max.PupilID, EventType = "OUT", EventDateTime = day.AddHours(12), LocID = "Sixth Form Gate" },
			});

			// The range from day to day covers both 08:30 and 12:00 on that date. The pupil filter
			// leaves only Lily's event, so exactly one event is expected, and it is her IN.
			Assert.Equal("IN", Assert.Single(ClientFunctions.GetPupilEvents(info, day, day, lily.PupilID, false)).EventType);
			var left = ClientFunctions.GetPupil(info, max.PupilID);
			// Adding an event is expected to update the pupil record as well: Max's LastActivity
			// and LastActivityLocation must match his 12:00 OUT at Sixth Form Gate.
			Assert.Equal(("OUT", "Sixth Form Gate"), (left.LastActivity, left.LastActivityLocation));
			ClientFunctions.DisablePupil(info, lily.PupilID);
			var enabled = ClientFunctions.GetPupilList(info, false).Select(p => p.PupilID).ToList();
			Assert.Contains(max.PupilID, enabled);
			Assert.DoesNotContain(lily.PupilID, enabled);
			Assert.Contains(lily.PupilID, ClientFunctions.GetPupilList(info, true).Select(p => p.PupilID));
		}

		[Fact]
		public void ClubsGroupsDestinationsAndTripsAreAddedAndListed()
		{
			var info = _core.Connect();
			var start = DateTime.Now;

			// addClub returns a dictionary, and its "ID" entry holds the new club's key.
			var chessId = ClientFunctions.addClub(info, new Club { Name = "Chess Club B" })["ID"];
			ClientFunctions.addClub(info, new Club { Name = "Robotics Club" });
			var groupId = ClientFunctions.AddPupilGroup(info, new PupilGroup { Name = "Year 8 Trip", Enabled = true })["ID"];
			// P-1001 and P-1002 are never added as pupil records here, so the test expects group
			// membership to accept any pupil ID string.
			ClientFunctions.AddPupilToGroup(info, "P-1001", groupId);
			ClientFunctions.AddPupilToGroup(info, "P-1002", groupId);
			var museumId = ClientFunctions.AddDestination(info, new Destination { Name = "Natural History Museum", Enabled = true })["ID"];
			ClientFunctions.AddGroupTrackingActivity(info, new GroupTrackingActivity { ActivityName = "Museum visit", GroupID = groupId, DestinationID = museumId, StartDateTime = start });

			var clubs = ClientFunctions.ListClubs(info, start.Date, start.Date.AddDays(1), false).Select(c => c.Name).ToList();
			Assert.Contains("Robotics Club", clubs);
			Assert.Equal("Chess Club B", ClientFunctions.GetClub(info, chessId).Name);
			Assert.Contains("Year 8 Trip", ClientFunctions.ListPupilGroups(info, false).Select(g => g.Name));
			// Both sides are put in ascending order, so the check does not depend on the order the
			// members come back in.
			Assert.Equal(new[] { "P-1001", "P-1002" }, ClientFunctions.ListPupilGroupMembers(info, groupId).Select(m => m.PupilID).OrderBy(id => id));
			Assert.Contains("Natural History Museum", ClientFunctions.ListDestinations(info, false).Select(d => d.Name));
			// The window runs from midnight of start's date to one minute after start, so it
			// includes this trip. The predicate picks it out from trips that other tests may have
			// stored.
			var trip = Assert.Single(ClientFunctions.ListGroupTrackingActivity(info, start.Date, start.AddMinutes(1), false), a => a.GroupID == groupId);
			Assert.Equal(("Museum visit", museumId), (trip.ActivityName, trip.DestinationID));
		}

		[Fact]
		public void PupilEventsArePagedAndTheLastTripEventIsFound()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 2, 4);
			var ria = Pupil("Ria");
			ClientFunctions.AddPupilRecord(info, ria);
			// Only this OUT event carries a GroupTrackingID. The later IN event has none.
			ClientFunctions.AddPupilEvent(info, new PupilEvent { PupilID = ria.PupilID, EventType = "OUT", EventDateTime = day.AddHours(9), LocID = "Coach Bay", GroupTrackingID = "T-9" });
			ClientFunctions.AddPupilEvent(info, new PupilEvent { PupilID = ria.PupilID, EventType = "IN", EventDateTime = day.AddHours(15), LocID = "Main Reception" });

			// The test expects the 09:00 OUT event with T-9, not the later 15:00 IN event, which
			// has no trip ID.
			Assert.Equal("T-9", ClientFunctions.LastPupilGroupEvent(info, ria.PupilID).GroupTrackingID);
			// CheckPupilEventStatus returns a dictionary. Its LastActivityLocation must come from
			// the most recent event, the 15:00 IN at Main Reception.
			Assert.Equal("Main Reception", ClientFunctions.CheckPupilEventStatus(info, ria.PupilID)["LastActivityLocation"]);
			// 2030-02-04 holds only Ria's two events. With the trailing arguments 2 and 1 the test
			// expects one of them back, the IN event.
			Assert.Equal("IN", Assert.Single(ClientFunctions.GetAllPupilEventsPaginated(info, day, day, false, 2, 1)).EventType);
		}

		[Fact]
		public void ClubMembersAreListedAndTripSummariesFollowThePupilsEvents()
		{
			var info = _core.Connect();
			var now = DateTime.Now;
			var zoe = Pupil("Zoe");
			var yan = Pupil("Yan");
			ClientFunctions.AddPupilRecord(info, zoe);
			ClientFunctions.AddPupilRecord(info, yan);
			var clubId = ClientFunctions.addClub(info, new Club { Name = "Coding Club" })["ID"];
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = clubId, PupilID = zoe.PupilID });
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = clubId, PupilID = yan.PupilID });
			// Both sequences are sorted, because the GUID order of Zoe and Yan is random.
			Assert.Equal(new[] { zoe.PupilID, yan.PupilID }.OrderBy(id => id), ClientFunctions.ListClubMembers(info, clubId).Select(m => m.PupilID).OrderBy(id => id));

			// The returned "ActivityID" links the events below to this trip. PG-1 and D-1 are not
			// created in this test.
			var trip = ClientFunctions.AddGroupTrackingActivity(info, new GroupTrackingActivity { ActivityName = "Zoo visit", GroupID = "PG-1", DestinationID = "D-1", StartDateTime = now })["ActivityID"];
			ClientFunctions.AddPupilEvents(info, new List<PupilEvent>
			{
				new PupilEvent { PupilID = zoe.PupilID, EventType = "OUT", EventDateTime = now.AddMinutes(1), GroupTrackingID = trip },
				new PupilEvent { PupilID = yan.PupilID, EventType = "OUT", EventDateTime = now.AddMinutes(1), GroupTrackingID = trip },
				new PupilEvent { PupilID = yan.PupilID, EventType = "IN", EventDateTime = now.AddMinutes(2), GroupTrackingID = trip },
			});
			// The summary is keyed by PupilID. Yan's value must be the time of his last trip
			// event, the IN at now plus two minutes. The check allows one second either way
			// instead of exact equality.
			Assert.Equal(now.AddMinutes(2), ClientFunctions.PupilGroupActivityStatusSummary(info, trip)[yan.PupilID], TimeSpan.FromSeconds(1));
			var summary = ClientFunctions.TodaysGroupTrackingSummaryController(info).Single(s => s.ActivityID == trip);
			// Zoe has only an OUT event and Yan went OUT then back IN, so the trip summary must
			// count one pupil signed out and one signed in.
			Assert.Equal((1, 1), (summary.SignedOut, summary.SignedIn));
		}

		[Fact]
		public void APupilsDietMedicalConditionsAndContactsAreAddedAndDeleted()
		{
			var info = _core.Connect();
			// The "DietaryID" returned here is the key that DeleteDietaryRequirement needs later,
			// together with the person ID.
			var diet = ExtendedPupilFunctions.AddDietaryRequirement(info, new DietaryRequirements { PersonID = "5002", Description = "Vegetarian" })["DietaryID"];
			ExtendedPupilFunctions.AddMedicalCondition(info, new MedicalCondition { MisID = "M-77", PersonID = "5002", ConditionName = "Hay fever" });
			var kit = ExtendedPupilFunctions.AddEmergencyContact(info, new EmergencyContact { PersonID = "5002", ContactName = "Kit Benn" })["ContactID"];
			ExtendedPupilFunctions.AddEmergencyContact(info, new EmergencyContact { PersonID = "5002", ContactName = "Lou Benn" });

			ExtendedPupilFunctions.DeleteDietaryRequirement(info, diet, "5002");
			ExtendedPupilFunctions.DeleteEmergencyContact(info, kit, "5002");
			Assert.Throws<Exceptions.DatastoreInternalException>(() => ExtendedPupilFunctions.DeleteMedicalCondition(info, "M-77", "5001"));
			Assert.Empty(ExtendedPupilFunctions.GetDietaryRequirements(info, "5002"));
			Assert.Equal("Hay fever", Assert.Single(ExtendedPupilFunctions.GetMedicalConditions(info, "5002")).ConditionName);
			Assert.Equal("Lou Benn", Assert.Single(ExtendedPupilFunctions.GetEmergencyContacts(info, "5002")).ContactName);
			// This relies on a Nut allergy requirement already stored for person 5001 before the
			// test runs. Deleting 5002's requirement must not touch it.
			Assert.Equal("Nut allergy", Assert.Single(ExtendedPupilFunctions.GetDietaryRequirements(info, "5001")).Description);
		}

		[Fact]
		public void PupilsAreChangedPhotographedAndDeleted()
		{
			var info = _core.Connect();
			var ada = Pupil("Ada");
			var ben = Pupil("Ben");
			ClientFunctions.AddPupilLastActivityInformation(info, new List<PupilRecord> { ada, ben });
			// Changes the local record and sends the whole record through ChangePupil. The test
			// expects only the form to change.
			ada.Form = "9E";
			ClientFunctions.ChangePupil(info, ada);
			ClientFunctions.ReplacePupilImage(info, ben.PupilID, "YmVu");

			Assert.Equal("9E", ClientFunctions.GetPupil(info, ada.PupilID).Form);
			// A pupil who never had an image must come back as an empty string, not null and not
			// an error.
			Assert.Equal(("YmVu", ""), (ClientFunctions.GetPupilImage(info, ben.PupilID), ClientFunctions.GetPupilImage(info, ada.PupilID)));
			ClientFunctions.DeletePupil(info, ben.PupilID);
			Assert.Throws<WebException>(() => ClientFunctions.GetPupilImage(info, ben.PupilID));
			var left = ClientFunctions.GetPupilList(info, true).Select(p => p.PupilID).ToList();
			Assert.Contains(ada.PupilID, left);
			Assert.DoesNotContain(ben.PupilID, left);
		}

		[Fact]
		public void PupilEventsAreUpdatedAndReadWithTheirPupilsAndAsSessionMarks()
		{
			var info = _core.Connect();
			var day = new DateTime(2030, 3, 4);
			var cy = Pupil("Cy");
			var di = Pupil("Di");
			(cy.PersonID, cy.Year, cy.AMMark, di.PersonID, di.Year, di.PMMark) = ("7-" + cy.PupilID, "Year 7", "/", "12-" + di.PupilID, "Year 12", "L");
			ClientFunctions.AddPupilLastActivityInformation(info, new List<PupilRecord> { cy, di });
			ClientFunctions.AddPupilEvents(info, new List<PupilEvent>
			{
				new PupilEvent { PupilID = cy.PupilID, EventType = "IN", EventDateTime = day.AddHours(8.5), LocID = "Gate" },
				new PupilEvent { PupilID = di.PupilID, EventType = "IN", EventDateTime = day.AddHours(13), LocID = "Sixth Form Gate" },
			});
			ClientFunctions.UpdatePupilEvents(info, new List<PupilEvent> { new PupilEvent { PupilID = cy.PupilID, EventType = "IN", EventDateTime = day.AddHours(8.5), LocID = "Main Reception" } });

			var withEvents = ClientFunctions.GetPupilsWithEvents(info, day, day, false, false);
			Assert.Equal("Main Reception", Assert.Single(withEvents.Single(p => p.Pupil.PupilID == cy.PupilID).Events).LocID);
			var lower = ClientFunctions.GetPupilExtended(info, day, day.AddDays(1), "ALL", "IN", true, false);
			Assert.Equal(("AM", "/"), lower.Where(m => m.PersonID == cy.PersonID).Select(m => (m.Session, m.Mark)).Single());
			Assert.DoesNotContain(lower, m => m.PersonID == di.PersonID);
			var sixth = Assert.Single(ClientFunctions.GetPupilExtended(info, day, day.AddDays(1), di.PupilID, "ALL", false, true));
			Assert.Equal(("PM", "L"), (sixth.Session, sixth.Mark));
		}

		[Fact]
		public void RecurringClubsKeepTheirMembersAndActionsUntilDeleted()
		{
			var info = _core.Connect();
			var ivy = Pupil("Ivy");
			var jon = Pupil("Jon");
			ClientFunctions.AddPupilRecord(info, ivy);
			ClientFunctions.AddPupilRecord(info, jon);
			var drama = ClientFunctions.AddRecurringClub(info, new RecurringClub { Name = "Drama Club" })["ID"];
			var art = ClientFunctions.AddRecurringClub(info, new RecurringClub { Name = "Art Club" })["ID"];
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = drama, PupilID = ivy.PupilID });
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = art, PupilID = jon.PupilID });
			ClientFunctions.AddPupilEvent(info, new PupilEvent { PupilID = ivy.PupilID, EventType = "IN", EventDateTime = new DateTime(2030, 3, 5, 15, 30, 0), ClubID = drama });

			Assert.Contains("Art Club", ClientFunctions.ListRecurringClubs(info).Select(k => k.Name));
			// The result is compared without sorting, so the test depends on members coming back
			// in club-list order: Drama then Art.
			Assert.Equal(new[] { ivy.PupilID, jon.PupilID }, ClientFunctions.ListClubMembersByClubs(info, true, true, new List<string> { drama, art }).Select(m => m.PupilID));
			var action = Assert.Single(ClientFunctions.GetClubActions(info, drama));
			Assert.Equal((ivy.PupilID, "IN", "Tuesday"), (action.PupilID, action.Action, action.DayOfWeek));
			ClientFunctions.DeleteClubMember(info, drama, ivy.PupilID);
			Assert.Empty(ClientFunctions.ListClubMembers(info, drama));
			ClientFunctions.DeleteRecurringClub(info, art);
			Assert.DoesNotContain("Art Club", ClientFunctions.ListRecurringClubs(info).Select(k => k.Name));
		}

		[Fact]
		public void PupilGroupsMembershipAndDestinationsAreDeleted()
		{
			var info = _core.Connect();
			var kai = Pupil("Kai");
			ClientFunctions.AddPupilRecord(info, kai);
			var choir = ClientFunctions.AddPupilGroup(info, new PupilGroup { Name = "Choir Trip", Enabled = true })["ID"];
			var band = ClientFunctions.AddPupilGroup(info, new PupilGroup { Name = "Band Trip", Enabled = true })["ID"];
			ClientFunctions.AddPupilToGroup(info, kai.PupilID, choir);
			ClientFunctions.AddPupilToGroup(info, kai.PupilID, band);
			// Kai belongs to both groups. The names are sorted because the groups come back in no
			// set order.
			Assert.Equal(new[] { "Band Trip", "Choir Trip" }, ClientFunctions.ListPupilGroupsBelongedTo(info, kai.PupilID).Select(g => g.Name).OrderBy(n => n));
			ClientFunctions.DeletePupilFromGroup(info, kai.PupilID, choir);
			ClientFunctions.DeletePupilGroup(info, band);
			// Kai is removed from Choir and Band is deleted, so he must belong to no group. Band
			// must also disappear even when disabled groups are listed.
			Assert.Empty(ClientFunctions.ListPupilGroupsBelongedTo(info, kai.PupilID));
			Assert.DoesNotContain("Band Trip", ClientFunctions.ListPupilGroups(info, true).Select(g => g.Name));

			var pier = ClientFunctions.AddDestination(info, new Destination { Name = "Pier", Enabled = true })["ID"];
			ClientFunctions.AddDestination(info, new Destination { Name = "Castle", Enabled = true });
			// Only Pier is deleted, so Castle must stay in the list, which includes disabled
			// destinations.
			ClientFunctions.DeleteDestination(info, pier);
			var places = ClientFunctions.ListDestinations(info, true).Select(d => d.Name).ToList();
			Assert.Contains("Castle", places);
			Assert.DoesNotContain("Pier", places);
		}
	}
}
