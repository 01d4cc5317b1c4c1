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
			var concert = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Spring Concert", StartDate = new DateTime(2026, 3, 12, 18, 0, 0), EndDate = new DateTime(2026, 3, 12, 20, 0, 0) })["EventID"];
			var sports = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Sports Day", StartDate = new DateTime(2026, 4, 20, 9, 0, 0), EndDate = new DateTime(2026, 4, 20, 15, 0, 0) })["EventID"];
			ClientFunctions.AddEventVisitors(info, new List<BasicPreBookedDetails>
			{
				new BasicPreBookedDetails { FirstName = "Ada", Surname = "Lane", EventName = "Spring Concert" },
				new BasicPreBookedDetails { FirstName = "Ben", Surname = "Cole", EventName = "Spring Concert" },
			});

			Assert.Equal(new[] { concert }, ClientFunctions.GetEventsByDate(info, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31), false).Select(e => e.EventID));
			var attendees = ClientFunctions.GetAttendees(info, concert, false, false);
			Assert.Equal(new[] { "Ada", "Ben" }, attendees.Select(a => a.BasicDetails.FirstName).OrderBy(n => n));
			Assert.Equal("Spring Concert", ClientFunctions.GetEventsByMember(info, attendees[1].BasicDetails.PreBookedID).Single().EventName);

			var breakfast = ClientFunctions.AddEvent(info, new EventDetails { EventName = "Breakfast Club", StartDate = new DateTime(2026, 9, 7, 7, 45, 0) })["EventID"];
			Assert.True(PermanentEventFunctions.IsPermanentEvent(info, Guid.Parse(breakfast)));
			Assert.False(PermanentEventFunctions.IsPermanentEvent(info, Guid.Parse(concert)));

			ClientFunctions.DeleteEvent(info, sports);
			Assert.Empty(ClientFunctions.GetEventsByDate(info, new DateTime(2026, 4, 1), new DateTime(2026, 4, 30), false));
		}
	}
}
