/*
 * Tests the client functions that keep reports, scheduled and favourite reports, notifications and
 * their history, in-view and HUD messages, and that describe and query tables as XML, all on one
 * connection from the shared core fixture. Report and notification lists are store-wide, so each
 * test either deletes what it adds or asserts with Contains instead of exact equality. The XML
 * join test depends on pupil group rows the store already holds, and the cloud calls use the id
 * passed to them as given.
 */
using System;
using System.Linq;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>
	/// Sharing the Core collection means these tests run one after another against the same store
	/// as the other test classes.
	/// </summary>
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
			// Exact equality here holds only because the other report tests delete the reports
			// they add; R-2 itself is never removed.
			Assert.Equal(new[] { "Fire roll" }, ClientFunctions.GetAllReports(info).Select(r => r.Name));
			var evac = ClientFunctions.CreateEvacID(info);
			// CreateEvacID returns the new evacuation id, which GetEvacReports is expected to list
			// straight away.
			Assert.Contains(evac, ClientFunctions.GetEvacReports(info));

			ClientFunctions.AddNotification(info, new Notification { ID = "N-1", Name = "Fire drill", Message = "Drill at 10:00" });
			ClientFunctions.AddNotificationHistory(info, new NotificationHistory { NotificationID = "N-1", SentDate = new DateTime(2026, 2, 2, 9, 0, 0), Details = "Sent to staff" });
			ClientFunctions.AddNotificationHistory(info, new NotificationHistory { NotificationID = "N-1", SentDate = new DateTime(2026, 2, 2, 9, 5, 0), Details = "Sent to visitors" });
			// The two history entries are five minutes apart and come back in the order they were
			// added, which is also their time order.
			Assert.Equal(new[] { "Sent to staff", "Sent to visitors" }, ClientFunctions.GetHistoryByNotificationId(info, "N-1").Select(h => h.Details));

			ClientFunctions.AddInViewMessage(info, new InViewMessage { Message = "Open evening", StartDate = new DateTime(2026, 2, 1), EndDate = new DateTime(2026, 2, 7) });
			ClientFunctions.AddInViewMessage(info, new InViewMessage { Message = "Half term", StartDate = new DateTime(2026, 2, 16), EndDate = new DateTime(2026, 2, 20) });
			// The query window lies inside the second message's start and end and wholly after the
			// first message's end, so only the second message is returned.
			Assert.Equal(new[] { "Half term" }, ClientFunctions.GetInViewMessages(info, new DateTime(2026, 2, 18), new DateTime(2026, 2, 19)).Select(m => m.Message));
		}

		[Fact]
		public void TablesAreDescribedAndQueriedAsXml()
		{
			var info = _core.Connect();
			ClientFunctions.AddDestination(info, new Destination { Name = "Tate Modern", Enabled = true });
			// GetColumns maps each column name to a type name; the expected values are the .NET
			// names of a string column and a boolean column.
			var columns = ClientFunctions.GetColumns(info, "Destinations");
			Assert.Equal(("String", "Boolean"), (columns["Name"], columns["Enabled"]));
			// The SQL is passed through as given and the rows come back as XML with one element
			// per column, so matching a single element avoids depending on the other columns.
			Assert.Contains("<Name>Tate Modern</Name>", ClientFunctions.GetXMLData(info, new GetXMLDataObject { Query = "SELECT * FROM Destinations WHERE Enabled = 1" }));
			// This test adds no group members or pupils, so the expected fragment relies on rows
			// already in the store.
			Assert.Contains("<GroupID>PG-1</GroupID><PupilID>P-1001</PupilID><PersonID>5001</PersonID><FirstName>Amelia</FirstName>",
				ClientFunctions.GetXMLJoin(info, new GetXMLJoinObject { Query = "SELECT * FROM PupilGroupMembers m INNER JOIN Pupils p ON m.PupilID = p.PupilID" }));
		}

		[Fact]
		public void ScheduledReportsKeepTheirHistoryAndUsersTheirFavourites()
		{
			var info = _core.Connect();
			ClientFunctions.AddReport(info, new NorleTraReport { ID = "R-F1", Name = "Absences", Report = "<report/>" });
			ClientFunctions.AddReport(info, new NorleTraReport { ID = "R-F2", Name = "Visitors", Report = "<report/>" });
			// AddScheduledReport returns the new id as a string under ID; it parses as an int,
			// unlike the Guid ids of other tables.
			var weekly = int.Parse(ClientFunctions.AddScheduledReport(info, new ScheduledReport { ReportID = "R-F1", Schedule = "Mon 08:00" })["ID"]);
			var daily = int.Parse(ClientFunctions.AddScheduledReport(info, new ScheduledReport { ReportID = "R-F2", Schedule = "Daily 17:00" })["ID"]);
			ClientFunctions.AddReportHistory(info, new ReportHistory { ReportID = "R-F1", ScheduledID = weekly, RunDate = new DateTime(2026, 3, 2, 8, 0, 0) });
			ClientFunctions.AddReportHistory(info, new ReportHistory { ReportID = "R-F1", RunDate = new DateTime(2026, 3, 3, 11, 0, 0) });
			// Both history entries belong to R-F1, but only the first carries ScheduledID, so the
			// report query finds two entries and the scheduled query finds one.
			Assert.Equal(2, ClientFunctions.GetHistoryByReportId(info, "R-F1").Count);
			Assert.Equal(new DateTime(2026, 3, 2, 8, 0, 0), Assert.Single(ClientFunctions.GetHistoryByScheduledID(info, weekly)).RunDate);
			ClientFunctions.DeleteScheduledReport(info, daily);
			Assert.Equal(new[] { "Mon 08:00" }, ClientFunctions.GetScheduledReports(info).Select(s => s.Schedule));

			// AddFavouriteReport takes the report id before the user id, while
			// DeleteFavouriteReport takes the user id first; each call here follows its own order.
			ClientFunctions.AddFavouriteReport(info, "R-F1", "S-2001");
			ClientFunctions.AddFavouriteReport(info, "R-F2", "S-2001");
			ClientFunctions.DeleteFavouriteReport(info, "S-2001", "R-F1");
			Assert.Equal(new[] { "R-F2" }, ClientFunctions.ListFavouriteReports(info, "S-2001"));
			// The reports go again: the list of reports is shared with the test above
			ClientFunctions.DeleteReport(info, "R-F1");
			ClientFunctions.DeleteReport(info, "R-F2");
		}

		[Fact]
		public void NotificationsAreListedAndDeletedWithTheirHistory()
		{
			var info = _core.Connect();
			ClientFunctions.AddNotification(info, new Notification { ID = "N-F1", Name = "Snow day", Message = "School closed" });
			ClientFunctions.AddNotification(info, new Notification { ID = "N-F2", Name = "Lockdown", Message = "Stay inside" });
			ClientFunctions.AddNotificationHistory(info, new NotificationHistory { NotificationID = "N-F1", SentDate = DateTime.Now, Details = "Sent to parents" });
			// Deleting the notification is expected to remove its history too, as the empty
			// history query below shows.
			ClientFunctions.DeleteNotification(info, "N-F1");
			// The list is checked with Contains because notifications added by other tests remain
			// in it.
			var names = ClientFunctions.GetNotifications(info).Select(n => n.Name).ToList();
			Assert.Contains("Lockdown", names);
			Assert.DoesNotContain("Snow day", names);
			Assert.Empty(ClientFunctions.GetHistoryByNotificationId(info, "N-F1"));
		}

		[Fact]
		public void ReportsUploadedToTheCloudAreGeneratedAndRemoved()
		{
			var info = _core.Connect();
			Assert.True(ClientFunctions.UploadReportToCloud(info, new UploadReportToCloudObject { ReportName = "Registers", ReportData = "<registers/>" }));
			Assert.True(ClientFunctions.UploadReportToCloud(info, new UploadReportToCloudObject { ReportName = "Visits", ReportData = "<visits/>" }));
			// Uploaded data is stored as reports that GetAllReports lists under the given names;
			// ordering by name puts Registers at index 0 and Visits at index 1.
			var reports = ClientFunctions.GetAllReports(info).Where(r => r.Name == "Registers" || r.Name == "Visits").OrderBy(r => r.Name).ToList();
			// GenerateReport returns the uploaded data unchanged for the report id it is given.
			Assert.Equal("<visits/>", ClientFunctions.GenerateReport(info, "3719", reports[1].ID));
			Assert.True(ClientFunctions.RemoveReportFromCloud(info, "3719", reports[0].ID));
			// A second removal of the same report returns false instead of throwing.
			Assert.False(ClientFunctions.RemoveReportFromCloud(info, "3719", reports[0].ID));
			// Generating a report that has been removed from the cloud throws WebException.
			Assert.Throws<global::System.Net.WebException>(() => ClientFunctions.GenerateReport(info, "3719", reports[0].ID));
			// The uploaded reports are deleted so that the store-wide report list stays exact for
			// the other tests.
			reports.ForEach(r => ClientFunctions.DeleteReport(info, r.ID));
		}

		[Fact]
		public void HUDMessagesAreNewOnceForEachCallerAndRecentForADay()
		{
			var info = _core.Connect();
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Fire drill at 10:00" });
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Old notice", MessageDate = DateTime.Now.AddDays(-3) });
			// The first check returns every message this caller has not seen yet, however old, and
			// marks them as seen, so the next call returns nothing.
			Assert.Equal(new[] { "Fire drill at 10:00", "Old notice" }, ClientFunctions.CheckNewHUDMessages(info).Select(m => m.Message));
			Assert.Empty(ClientFunctions.CheckNewHUDMessages(info));
			ClientFunctions.AddHUDMessage(info, new HUDMessage { Message = "Lunch moved" });
			Assert.Equal(new[] { "Lunch moved" }, ClientFunctions.CheckNewHUDMessages(info).Select(m => m.Message));
			// GetRecentHUDMessages filters by date instead of by seen state, so the message dated
			// three days back drops out; a message added without MessageDate counts as recent.
			Assert.Equal(new[] { "Fire drill at 10:00", "Lunch moved" }, ClientFunctions.GetRecentHUDMessages(info).Select(m => m.Message));
		}
	}
}
