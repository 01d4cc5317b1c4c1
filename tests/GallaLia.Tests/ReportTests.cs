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
		public void ReportsUploadedToTheCloudAreGeneratedAndRemoved()
		{
			var info = _core.Connect();
			Assert.True(ClientFunctions.UploadReportToCloud(info, new UploadReportToCloudObject { ReportName = "Registers", ReportData = "<registers/>" }));
			Assert.True(ClientFunctions.UploadReportToCloud(info, new UploadReportToCloudObject { ReportName = "Visits", ReportData = "<visits/>" }));
			var reports = ClientFunctions.GetAllReports(info).Where(r => r.Name == "Registers" || r.Name == "Visits").OrderBy(r => r.Name).ToList();
			Assert.Equal("<visits/>", ClientFunctions.GenerateReport(info, "3719", reports[1].ID));
			Assert.True(ClientFunctions.RemoveReportFromCloud(info, "3719", reports[0].ID));
			Assert.False(ClientFunctions.RemoveReportFromCloud(info, "3719", reports[0].ID));
			Assert.Throws<global::System.Net.WebException>(() => ClientFunctions.GenerateReport(info, "3719", reports[0].ID));
			reports.ForEach(r => ClientFunctions.DeleteReport(info, r.ID));
		}
	}
}
