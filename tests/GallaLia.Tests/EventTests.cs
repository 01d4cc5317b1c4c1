using System;
using System.Collections.Generic;
using System.Linq;
using SelvoNia.Structures;
using GallaLia.Events;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class EventTests
	{
		readonly CoreStandIn _core;
		public EventTests(CoreStandIn core) => _core = core;

		[Fact]
		public void EventsAreListedByDateAndMemberWithTheirAttendees()
		{
			var info = _core.Connect();
			// AddEvent's result holds the new event's ID under "EventID".
			var concert = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Spring Concert", StartDate = new DateTime(2026, 3, 12, 18, 0, 0), EndDate = new DateTime(2026, 3, 12, 20, 0, 0) })["EventID"];
			var sports = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Sports Day", StartDate = new DateTime(2026, 4, 20, 9, 0, 0), EndDate = new DateTime(2026, 4, 20, 15, 0, 0) })["EventID"];
			// Each visitor is matched to its event by the event's name, not its ID.
			ClientFunctions.AddEventVisitors(info, new List<BasicPreBookedDetails>
			{
				new BasicPreBookedDetails { FirstName = "Ada", Surname = "Lane", EventName = "Spring Concert" },
				new BasicPreBookedDetails { FirstName = "Ben", Surname = "Cole", EventName = "Spring Concert" },
			});

			// The date range covers only the concert's month; the sports event falls in the next
			// month.
			Assert.Equal(new[] { concert }, ClientFunctions.GetEventsByDate(info, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31), false).Select(e => e.EventID));
			// The two false flags are passed unchanged to every attendee read in this class.
			var attendees = ClientFunctions.GetAttendees(info, concert, false, false);
			// Names are sorted before comparing because attendees may be returned in any order.
			Assert.Equal(new[] { "Ada", "Ben" }, attendees.Select(a => a.BasicDetails.FirstName).OrderBy(n => n));
			// Either attendee was booked only for the concert, so whichever one lies at index 1,
			// its PreBookedID leads to that single event.
			Assert.Equal("Spring Concert", ClientFunctions.GetEventsByMember(info, attendees[1].BasicDetails.PreBookedID).Single().EventName);

			// This event is added without an EndDate.
			var breakfast = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Breakfast Club", StartDate = new DateTime(2026, 9, 7, 7, 45, 0) })["EventID"];
			// IsPermanentEvent takes a Guid, so the string ID is parsed; the event with no end
			// date counts as permanent and the concert, which has one, does not.
			Assert.True(PermanentEventFunctions.IsPermanentEvent(info, Guid.Parse(breakfast)));
			Assert.False(PermanentEventFunctions.IsPermanentEvent(info, Guid.Parse(concert)));

			ClientFunctions.DeleteEvent(info, sports);
			// Deleting the sports event leaves its month with no events.
			Assert.Empty(ClientFunctions.GetEventsByDate(info, new DateTime(2026, 4, 1), new DateTime(2026, 4, 30), false));
		}

		[Fact]
		public void GroupsHoldTheirMembersAndEventsAndWalkInsCountAsPresent()
		{
			var info = _core.Connect();
			var groupId = ClientFunctions.AddGroup(info, new GroupDetails { GroupName = "Governors" })["GroupID"];
			// AddGroupMembers takes several members at once, each naming the group's ID.
			ClientFunctions.AddGroupMembers(info, new List<GroupMember> { new GroupMember { GroupID = groupId, MemberID = "M-1" }, new GroupMember { GroupID = groupId, MemberID = "M-2" } });
			var questions = new List<CustomQuestions> { new CustomQuestions { QuestionID = 7, Question = "Parking needed?" } };
			// GroupID links the event to the group, which GetEventsByGroup relies on below, and
			// Questions are stored with the event.
			var meeting = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Governors Meeting", GroupID = groupId, StartDate = new DateTime(2026, 5, 4, 18, 0, 0), Questions = questions })["EventID"];
			ClientFunctions.AddEventVisitors(info, new List<BasicPreBookedDetails> { new BasicPreBookedDetails { FirstName = "Vic", EventName = "Governors Meeting" } });
			// The walk-in is added together with its own IN activity, and its result holds the new
			// PreBookedID.
			var walkIn = ClientFunctions.AddUnbookedAttendee(info, new ExtendedPrebookDetails
			{
				BasicDetails = new BasicPreBookedDetails { FirstName = "Uma", EventName = "Governors Meeting" },
				Activity = new List<VisitorActivity> { new VisitorActivity { Action = "IN", ActionDateTime = DateTime.Now, Location = "Hall" } },
			})["PreBookedID"];

			Assert.Equal(new[] { "M-1", "M-2" }, ClientFunctions.GetGroupMembers(info, groupId).Select(m => m.MemberID).OrderBy(m => m));
			// The group has exactly one event and that event exactly one question.
			Assert.Equal("Parking needed?", Assert.Single(ClientFunctions.GetEventQuestions(info, Assert.Single(ClientFunctions.GetEventsByGroup(info, groupId)).EventID)).Question);
			// The booked visitor and the walk-in are both returned as attendees of the meeting.
			Assert.Equal(new[] { "Uma", "Vic" }, ClientFunctions.GetEVentAttendeesByEventIDs(info, new List<string> { meeting }, false, false).Select(a => a.BasicDetails.FirstName).OrderBy(n => n));
			// Only the walk-in carries an IN activity, so one attendee counts as present, and that
			// is enough for WasEventAttended.
			Assert.Equal(1, ClientFunctions.CountEventAttendeesPresent(info, meeting));
			Assert.True(ClientFunctions.WasEventAttended(info, meeting));
			// The walk-in is read back with its single activity and the location given when it was
			// added.
			Assert.Equal("Hall", Assert.Single(ClientFunctions.GetEventAttendee(info, walkIn, true, false).Activity).Location);
		}

		[Fact]
		public void RecurringEventsAreAddedListedAndFoundById()
		{
			var info = _core.Connect();
			// Choir is defined by day of week, start time and duration; PTA below is defined only
			// by week of month.
			var choir = ClientFunctions.AddRecurringEvent(info, new RecurringEventDetails { ShortName = "Choir", StartDate = new DateTime(2026, 9, 7), StartTime = "15:30", Duration = 60, DaysOfWeek = new List<DayOfWeek> { DayOfWeek.Monday } })["ID"];
			ClientFunctions.AddRecurringEvent(info, new RecurringEventDetails { ShortName = "PTA", StartDate = new DateTime(2026, 9, 1), WeeksOfMonth = new List<int> { 1 } });
			Assert.Equal(DayOfWeek.Monday, Assert.Single(ClientFunctions.GetRecurringEvent(info, choir).DaysOfWeek));
			// Listed in the order added; within this class the only other recurring event is
			// deleted in the same test that adds it.
			Assert.Equal(new[] { "Choir", "PTA" }, ClientFunctions.GetRecurringEvents(info).Select(e => e.ShortName));
			// An unknown ID gives null instead of an exception.
			Assert.Null(ClientFunctions.GetRecurringEvent(info, "no-such-event"));
		}

		[Fact]
		public void AGroupsMembersLeaveAnEventAndADeletedClubTakesItsMembers()
		{
			var info = _core.Connect();
			// The group ID is chosen here because RemoveGroupMembersFromEvent below takes the
			// group as an int.
			ClientFunctions.AddGroup(info, new GroupDetails { GroupID = "7301", GroupName = "Parents" });
			var open = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Open Morning", StartDate = new DateTime(2026, 10, 3, 9, 0, 0) })["EventID"];
			ClientFunctions.AddEventVisitors(info, new List<BasicPreBookedDetails> { new BasicPreBookedDetails { FirstName = "Dee", EventName = "Open Morning" }, new BasicPreBookedDetails { FirstName = "Eli", EventName = "Open Morning" } });
			var dee = ClientFunctions.GetAttendees(info, open, false, false).Single(a => a.BasicDetails.FirstName == "Dee").BasicDetails.PreBookedID;
			// Only one of the two visitors becomes a member of the group.
			ClientFunctions.AddGroupMember(info, new GroupMember { GroupID = "7301", MemberID = dee });
			// "Removed" holds, as text, how many group members were taken off the event: just the
			// one added above.
			Assert.Equal("1", ClientFunctions.RemoveGroupMembersFromEvent(info, 7301, open)["Removed"]);
			Assert.Equal(new[] { "Eli" }, ClientFunctions.GetAttendees(info, open, false, false).Select(a => a.BasicDetails.FirstName));
			// Removing members from an event leaves the group itself in place.
			Assert.Contains("Parents", ClientFunctions.GetGroups(info).Select(g => g.GroupName));

			// addClub's result holds the new club's ID under "ID".
			var drama = ClientFunctions.addClub(info, new Club { Name = "Drama Club" })["ID"];
			var art = ClientFunctions.addClub(info, new Club { Name = "Art Club" })["ID"];
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = drama, PupilID = "P-1001" });
			ClientFunctions.AddClubMember(info, new ClubMember { ClubID = art, PupilID = "P-1001" });
			// Deleting one club must also drop its membership row while the same pupil's
			// membership of the other club stays.
			ClientFunctions.DeleteClub(info, drama);
			// Reading a deleted club fails with WebException.
			Assert.Throws<global::System.Net.WebException>(() => ClientFunctions.GetClub(info, drama));
			Assert.Equal("P-1001", Assert.Single(ClientFunctions.ListClubMembers(info, art)).PupilID);
			// GetXMLData runs the raw query and returns XML, so the absence of the deleted club's
			// ClubID element shows that no membership row still names it.
			Assert.DoesNotContain($"<ClubID>{drama}</ClubID>", ClientFunctions.GetXMLData(info, new GetXMLDataObject { Query = "SELECT * FROM ClubMembers" }));
		}

		[Fact]
		public void GroupsTheirMembersAndRecurringEventsAreDeleted()
		{
			var info = _core.Connect();
			var staff = ClientFunctions.AddGroup(info, new GroupDetails { GroupName = "Staff" })["GroupID"];
			var parents = ClientFunctions.AddGroup(info, new GroupDetails { GroupName = "Parents" })["GroupID"];
			ClientFunctions.AddGroupMembers(info, new List<GroupMember> { new GroupMember { GroupID = staff, MemberID = "M-31" }, new GroupMember { GroupID = staff, MemberID = "M-32" }, new GroupMember { GroupID = parents, MemberID = "M-33" } });
			// DeleteGroupMember is keyed by member ID alone.
			ClientFunctions.DeleteGroupMember(info, "M-31");
			Assert.Equal("M-32", Assert.Single(ClientFunctions.GetGroupMembers(info, staff)).MemberID);
			ClientFunctions.DeleteGroup(info, parents);
			// Reading the members of a deleted group fails with WebException instead of giving an
			// empty list.
			Assert.Throws<global::System.Net.WebException>(() => ClientFunctions.GetGroupMembers(info, parents));

			var fair = ClientFunctions.AddRecurringEvent(info, new RecurringEventDetails { ShortName = "Fair", StartDate = new DateTime(2026, 6, 1) })["ID"];
			ClientFunctions.DeleteRecurringEvent(info, fair);
			// A deleted recurring event reads back as null, just like an unknown ID.
			Assert.Null(ClientFunctions.GetRecurringEvent(info, fair));
		}
	}
}
