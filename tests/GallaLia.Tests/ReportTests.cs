using System;
using System.Linq;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class ReportTests
	{
		readonly CoreStandIn _core;
		public ReportTests(CoreStandIn core) => _core = core;

		[Fact]
		public void ReportsNotificationHistoryAndInViewMessagesAreKeptAndListed()
		{
			var info = _core.Connect();
			ClientFunctions.AddReport(info, new NorleTraReport { ID = "R-1", Name = "Late staff", Report = "<report/>" });
			ClientFunctions.AddReport(info, new NorleTraReport { ID = "R-2", Name = "Fire roll", Report = "<report/>" });
			ClientFunctions.DeleteReport(info, "R-1");
			Assert.Equal(new[] { "Fire roll" }, ClientFunctions.GetAllReports(info).Select(r => r.Name));
			var evac = ClientFunctions.CreateEvacID(info);
			Assert.Contains(evac, ClientFunctions.GetEvacReports(info));

			ClientFunctions.AddNotification(info, new Notification { ID = "N-1", Name = "Fire drill", Message = "Drill at 10:00" });
			ClientFunctions.AddNotificationHistory(info, new NotificationHistory { NotificationID = "N-1", SentDate = new DateTime(2026, 2, 2, 9, 0, 0), Details = "Sent to staff" });
			ClientFunctions.AddNotificationHistory(info, new NotificationHistory { NotificationID = "N-1", SentDate = new DateTime(2026, 2, 2, 9, 5, 0), Details = "Sent to visitors" });
			Assert.Equal(new[] { "Sent to staff", "Sent to visitors" }, ClientFunctions.GetHistoryByNotificationId(info, "N-1").Select(h => h.Details));

			ClientFunctions.AddInViewMessage(info, new InViewMessage { Message = "Open evening", StartDate = new DateTime(2026, 2, 1), EndDate = new DateTime(2026, 2, 7) });
			ClientFunctions.AddInViewMessage(info, new InViewMessage { Message = "Half term", StartDate = new DateTime(2026, 2, 16), EndDate = new DateTime(2026, 2, 20) });
			Assert.Equal(new[] { "Half term" }, ClientFunctions.GetInViewMessages(info, new DateTime(2026, 2, 18), new DateTime(2026, 2, 19)).Select(m => m.Message));
		}

		[Fact]
		public void HUDMessagesAreNewOnceForEachCallerAndRecentForADay()
		{
			var info = _core.Connect();
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Fire drill at 10:00" });
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Old notice", MessageDate = DateTime.Now.AddDays(-3) });
			Assert.Equal(new[] { "Fire drill at 10:00", "Old notice" }, ClientFunctions.CheckNewHUDMessages(info).Select(m => m.Message));
			Assert.Empty(ClientFunctions.CheckNewHUDMessages(info));
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Lunch moved" });
			Assert.Equal(new[] { "Lunch moved" }, ClientFunctions.CheckNewHUDMessages(info).Select(m => m.Message));
			Assert.Equal(new[] { "Fire drill at 10:00", "Lunch moved" }, ClientFunctions.GetRecentHUDMessages(info).Select(m => m.Message));
		}
	}
}
