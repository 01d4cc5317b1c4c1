using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Checkpoint;
using GallaLia.Exceptions;
using GallaLia.LessonScan;
using GallaLia.People;
using GallaLia.Personnel;
using SelvoNia;
using SelvoNia.Checkpoint;
using SelvoNia.LessonScan;
using SelvoNia.Pupils;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>The management purposes: each writes two or more records through GallaLia and reads them back.</summary>
	[Collection("Core")]
	public class ManagementTests
	{
		readonly CoreStandIn _core;
		public ManagementTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task OffsiteAssetsAndCheckpointDevicesAreListedUntilDeleted()
		{
			var info = _core.Connect();
			// AssetId is set by the caller, but the listing carries its own Id, which is what
			// deletion takes below.
			await AssetFunctions.AddOffsiteAssetAsync(info, new OffsiteAsset { AssetId = Guid.NewGuid(), QRCode = "QR-1", IsOffsite = true, DateTaken = new DateTime(2026, 1, 5) });
			await AssetFunctions.AddOffsiteAssetAsync(info, new OffsiteAsset { AssetId = Guid.NewGuid(), QRCode = "QR-2", IsOffsite = true, DateTaken = new DateTime(2026, 1, 6) });
			var assets = (await AssetFunctions.GetOffsiteAssetsAsync(info)).ToList();
			// Listed in the order added, so deleting the first entry removes the first asset.
			Assert.Equal(new[] { "QR-1", "QR-2" }, assets.Select(a => a.QRCode));
			await AssetFunctions.DeleteOffsiteAssetAsync(info, assets[0].Id);
			Assert.Equal(new[] { "QR-2" }, (await AssetFunctions.GetOffsiteAssetsAsync(info)).Select(a => a.QRCode));

			var lab = new Device { CheckpointId = Guid.NewGuid(), CheckpointName = "Lab door", CheckpointLocation = "Science" };
			DeviceFunctions.SaveCheckpointDevice(info, lab);
			// Two devices are saved with fresh CheckpointIds, so each becomes a separate row.
			DeviceFunctions.SaveCheckpointDevice(info, new Device { CheckpointId = Guid.NewGuid(), CheckpointName = "Gym door", CheckpointLocation = "Sports Hall" });
			lab.CheckpointLocation = "Science Block";
			// Saving again with an existing CheckpointId updates that device in place instead of
			// adding one.
			DeviceFunctions.SaveCheckpointDevice(info, lab);
			// The updated device is expected after the gym door, although it was saved first.
			Assert.Equal(new[] { "Sports Hall", "Science Block" }, DeviceFunctions.GetCheckpointDevices(info).Select(d => d.CheckpointLocation));
			DeviceFunctions.DeleteCheckpointDevice(info, lab.CheckpointId);
			// Only the gym door remains, so the other test in this class removes the device it
			// associates.
			Assert.Equal(new[] { "Gym door" }, DeviceFunctions.GetCheckpointDevices(info).Select(d => d.CheckpointName));
		}

		[Fact]
		public async Task BookableAssetsCheckpointActionsAndAssociatedDevicesAreKept()
		{
			var info = _core.Connect();
			// Two staff records supply owner IDs for the asset, parsed from their string IDs.
			Guid lee = Guid.Parse(ClientFunctions.AddDBSRecord(info, new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = "Lee", Surname = "Ward", MemberOfStaff = true } })["ID"]),
				mia = Guid.Parse(ClientFunctions.AddDBSRecord(info, new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = "Mia", Surname = "Ford", MemberOfStaff = true } })["ID"]);
			// The seed holds exactly one bookable asset.
			var ipad = (await AssetFunctions.GetAssetsAsync(info)).Single();
			// The asset listing leaves Photo empty; the photo is fetched separately.
			Assert.Null(ipad.Photo);
			// The stored photo is base64 text, so it starts with "iVBOR".
			Assert.StartsWith("iVBOR", (await AssetFunctions.GetAssetPhotoAsync(info, ipad.Id)).Photo);
			var lab = Guid.NewGuid();
			await AssetFunctions.UpdateAssetAsync(info, ipad.Id, lee, lab);
			// This update passes only an owner, and the location set by the first update is kept.
			await AssetFunctions.UpdateAssetAsync(info, ipad.Id, mia);
			var moved = (await AssetFunctions.GetAssetsAsync(info)).Single();
			// OwnerName follows the new owner's record.
			Assert.Equal((mia, "Mia Ford", lab), (moved.OwnerId, moved.OwnerName, moved.LocationId));

			// The action types are indexed by the integer form of an action's ActionType string,
			// as the lookup below shows.
			var types = ActionFunctions.GetActionTypes(info);
			var open = Guid.Parse(ActionFunctions.SaveAction(info, new SelvoNia.Checkpoint.Action { ActionName = "Lab door", ActionType = "3", ActionData = "relay 1" })["ActionId"]);
			var gate = Guid.Parse(ActionFunctions.SaveAction(info, new SelvoNia.Checkpoint.Action { ActionName = "Gate", ActionType = "1" })["ActionId"]);
			// ActionType comes back as a string and is parsed to index the types table; type "3"
			// must name "Open door".
			Assert.Equal("Open door", types[int.Parse(ActionFunctions.GetAction(info, open)["ActionType"])]);
			ActionFunctions.DeleteAction(info, gate);
			// A deleted action reads back as DatastoreInternalException.
			Assert.Throws<DatastoreInternalException>(() => ActionFunctions.GetAction(info, gate));
			Assert.Equal("relay 1", ActionFunctions.GetAction(info, open)["ActionData"]);

			// Associating a device number returns its CheckpointId.
			var reader = Guid.Parse(DeviceFunctions.AssociateDevice(info, "5307", "Gate reader")["CheckpointId"]);
			// Associating the same number again renames the existing device rather than adding a
			// second one.
			DeviceFunctions.AssociateDevice(info, "5307", "Front gate reader");
			Assert.Equal("Front gate reader", DeviceFunctions.GetCheckpointDevices(info).Single(d => d.CheckpointId == reader).CheckpointName);
			// Removed so that the device list the first test checks holds only its own gym door.
			DeviceFunctions.DeleteCheckpointDevice(info, reader);
		}

		[Fact]
		public void DepartmentsAbsencesHolidaysAndPersonnelBookingsAreKept()
		{
			var info = _core.Connect();
			ClientFunctions.AddDepartment(info, new SelvoNia.Structures.Department { Name = "Science" });
			ClientFunctions.AddDepartment(info, new SelvoNia.Structures.Department { Name = "Site" });
			// Deletes whichever department is listed first, which the assert needs to be Science,
			// so no other test may leave departments behind.
			ClientFunctions.DeleteDepartment(info, ClientFunctions.ListDepartments(info)[0].ID);
			Assert.Equal(new[] { "Site" }, ClientFunctions.ListDepartments(info).Select(d => d.Name));

			ClientFunctions.AddAbsenceType(info, new AbsenceType { Name = "Sickness" });
			// Single needs this to be the only absence type, so the test further down deletes both
			// of its own.
			var sickness = ClientFunctions.ListAbsenceType(info).Single();
			ClientFunctions.AddAbsence(info, new Absence { DBSID = "S-2001", AbsenceTypeID = sickness.ID, StartDate = new DateTime(2026, 1, 6) });
			ClientFunctions.AddAbsence(info, new Absence { DBSID = "S-2002", AbsenceTypeID = sickness.ID, StartDate = new DateTime(2026, 1, 7), EndDate = new DateTime(2026, 1, 9) });
			// Absences are listed in the order added, with or without an EndDate.
			Assert.Equal(new[] { "S-2001", "S-2002" }, ClientFunctions.ListAbsence(info).Select(a => a.DBSID));

			ClientFunctions.AddHolidayAllowance(info, new HolidayAllowance { DBSID = "S-2001", Allowance = 25.5m });
			ClientFunctions.AddHolidayAllowance(info, new HolidayAllowance { DBSID = "S-2002", Allowance = 30m });
			// Allowance is a decimal, so 25.5m comes back exact.
			Assert.Equal(25.5m, ClientFunctions.ListHolidayAllowance(info, "S-2001").Single().Allowance);
			ClientFunctions.DeleteHolidayAllowance(info, "S-2002");
			// The listing is filtered by DBSID and gives an empty list, not an error, once that
			// record's allowance is deleted.
			Assert.Empty(ClientFunctions.ListHolidayAllowance(info, "S-2002"));

			var link = Guid.NewGuid();
			PersonnelBookingsFunctions.AddPersonnelPrebook(info, new PersonnelBookings { LinkID = link, Reason = "Interview", ExpectedDate = new DateTime(2026, 2, 3, 10, 0, 0) });
			PersonnelBookingsFunctions.AddPersonnelPrebook(info, new PersonnelBookings { LinkID = link, Reason = "Training", ExpectedDate = new DateTime(2026, 3, 10, 9, 0, 0) });
			// The window covers only the first booking's month, so the later booking for the same
			// link is left out.
			var february = PersonnelBookingsFunctions.GetPersonnelPrebooks(info, link.ToString(), new DateTime(2026, 2, 1), new DateTime(2026, 2, 28));
			Assert.Equal("Interview", february.Single().Reason);
			// The single booking found above is deleted by its ID.
			PersonnelBookingsFunctions.DeletePersonnelPrebook(info, february[0].ID);
			Assert.Empty(PersonnelBookingsFunctions.GetPersonnelPrebooks(info, link.ToString(), new DateTime(2026, 2, 1), new DateTime(2026, 2, 28)));
		}

		[Fact]
		public async Task MarksLessonTimetablesAndRoomsAreKept()
		{
			var info = _core.Connect();
			ClientFunctions.AddExternalMark(info, new ExternalMark { PupilID = "P-1001", MarkType = "AM", Mark = "/", MarkDate = DateTime.Today });
			ClientFunctions.AddExternalMark(info, new ExternalMark { PupilID = "P-1002", MarkType = "PM", Mark = "L", MarkDate = DateTime.Today.AddDays(-1) });
			// Only today's marks are returned, so the mark dated yesterday does not appear.
			Assert.Equal("/", ClientFunctions.GetTodaysMarksForPupil(info, "P-1001").Single().Mark);
			Assert.Empty(ClientFunctions.GetTodaysMarksForPupil(info, "P-1002"));
			// Mark IDs are strings parsed to int for deletion; the PM mark is the only mark of
			// that type.
			ClientFunctions.DeleteExternalMark(info, int.Parse(ClientFunctions.GetExternalMarksByType(info, "PM").Single().ID));
			// Only the AM mark remains, which holds because the other tests delete their own
			// external marks.
			Assert.Equal(new[] { "P-1001" }, ClientFunctions.GetExternalMarks(info).Select(m => m.PupilID));

			// The batch write returns true, and marks are read back per form.
			Assert.True(ClientFunctions.WriteClassMarkSessionMarks(info, new List<ClassMarkSessionMark>
			{
				new ClassMarkSessionMark { FormID = "7A", PupilID = "P-1001", Session = "AM", Mark = "/" },
				new ClassMarkSessionMark { FormID = "12B", PupilID = "P-1002", Session = "AM", Mark = "N" },
			}));
			Assert.Equal("P-1001", ClientFunctions.GetClassMarkSessionMarks(info, "7A").Single().PupilID);

			// Pupil IDs are fresh GUIDs rather than seed IDs, so only these timetable rows can
			// match.
			Guid amelia = Guid.NewGuid(), oliver = Guid.NewGuid();
			PupilFunctions.SaveLessonTimetable(info, new List<Timetable>
			{
				new Timetable { PupilId = amelia, LessonName = "Maths", StartDateTime = new DateTime(2026, 1, 6, 9, 0, 0) },
				new Timetable { PupilId = amelia, LessonName = "Art", StartDateTime = new DateTime(2026, 1, 7, 9, 0, 0) },
				new Timetable { PupilId = oliver, LessonName = "Physics", StartDateTime = new DateTime(2026, 1, 6, 9, 0, 0) },
			});
			// A window from midnight to 23:59 of the maths day holds only that lesson for this
			// pupil.
			Assert.Equal("Maths", PupilFunctions.GetLessonTimetables(info, new DateTime(2026, 1, 6), new DateTime(2026, 1, 6, 23, 59, 0), amelia).Single().LessonName);

			// day is midnight after the lesson, giving a one-day window for the lesson-mark
			// queries.
			DateTime lesson = new DateTime(2026, 1, 6, 9, 0, 0), day = lesson.Date.AddDays(1);
			var maths = PupilFunctions.SaveLessonMark(info, new SelvoNia.Pupils.LessonMark { PupilId = amelia, MarkDateTime = lesson, Mark = "/", Status = "Sent" })["LessonMarkId"];
			PupilFunctions.SaveLessonMark(info, new SelvoNia.Pupils.LessonMark { PupilId = oliver, MarkDateTime = lesson, Mark = "L", Status = "Pending" });
			// GetLessonMarks gives key/value pairs whose values are the marks; the overloads used
			// below narrow them by status or by pupil.
			Assert.Equal(new[] { "/", "L" }, PupilFunctions.GetLessonMarks(info, lesson.Date, day).Values.OrderBy(m => m));
			Assert.Equal("L", PupilFunctions.GetLessonMarks(info, lesson.Date, day, "Pending").Single().Value);
			PupilFunctions.DeleteLessonMark(info, Guid.Parse(maths));
			// With its only mark deleted, the pupil has none left in the window.
			Assert.Empty(PupilFunctions.GetLessonMarks(info, lesson.Date, day, amelia));

			Guid lab1 = Guid.NewGuid();
			await Rooms.SaveLessonScanRooms(info, new List<Room>
			{
				new Room { RoomId = lab1, MISId = "R101", RoomName = "Lab 1", Enabled = true },
				new Room { RoomId = Guid.NewGuid(), MISId = "R102", RoomName = "Lab 2", Enabled = false },
			});
			// With both filters null every room is returned; the Guid filters by RoomId and the
			// bool by Enabled, as the next two asserts show.
			Assert.Equal(new[] { "R101", "R102" }, (await Rooms.GetLessonScanRooms(info, null, null)).Select(r => r.MISId));
			Assert.Equal("R101", (await Rooms.GetLessonScanRooms(info, lab1, null)).Single().MISId);
			Assert.Equal("R102", (await Rooms.GetLessonScanRooms(info, null, false)).Single().MISId);
		}

		[Fact]
		public void FilesLogsSystemErrorsAndTranslationsAreKept()
		{
			var info = _core.Connect();
			ClientFunctions.AddFile(info, new SelvoNia.Structures.FileInfo { Filename = "badge.png", UsedBy = "Badges", Content = "iVBORw0K" });
			ClientFunctions.AddFile(info, new SelvoNia.Structures.FileInfo { Filename = "logo.gif", UsedBy = "", Content = "R0lGOD" });
			// ListFiles is filtered by UsedBy, and with false the files come back without their
			// content.
			var badge = ClientFunctions.ListFiles(info, "Badges", false).Single();
			Assert.Null(badge.Content);
			Assert.Equal(badge.FileID, ClientFunctions.GetFileByName(info, "badge.png", "Badges").Single().FileID);
			// GetFile with true includes the content.
			Assert.Equal("iVBORw0K", ClientFunctions.GetFile(info, badge.FileID, true).Content);
			// A file saved with an empty UsedBy is listed under the empty string.
			Assert.Equal("logo.gif", ClientFunctions.ListFiles(info, "", false).Single().Filename);
			ClientFunctions.DeleteFile(info, badge.FileID);
			Assert.Empty(ClientFunctions.ListFiles(info, "Badges", false));

			// WriteLog answers with "OK" under "response".
			Assert.Equal("OK", ClientFunctions.WriteLog(info, new LogEntry { LogType = "Info", LogMessage = "Badge printed" })["response"]);

			ClientFunctions.AddSystemError(info, new SystemError { ErrorCode = 17, Message = "Printer offline", Image = "iVBORw0K" });
			ClientFunctions.AddSystemError(info, new SystemError { ErrorCode = 42, Message = "Camera missing" });
			// Errors are listed in the order added, and the listing leaves out their images.
			var errors = ClientFunctions.GetUnactionedSystemErrors(info, false, 1, 100);
			Assert.Equal(new[] { "Printer offline", "Camera missing" }, errors.Select(e => e.Message));
			Assert.All(errors, e => Assert.Null(e.Image));
			// The error ID is a string parsed to int; GetErrorImage fetches that error's image
			// separately.
			Assert.Equal("iVBORw0K", ClientFunctions.GetErrorImage(info, int.Parse(errors[0].ID)));
			// A processed error drops out of the unactioned list, leaving error code 42.
			ClientFunctions.SetSystemErrorProcessed(info, int.Parse(errors[0].ID));
			Assert.Equal(new[] { 42 }, ClientFunctions.GetUnactionedSystemErrors(info, false, 1, 100).Select(e => e.ErrorCode));

			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "fr", Phrase = "Sign in", Translation = "Se connecter" });
			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "fr", Phrase = "Sign out", Translation = "Se déconnecter" });
			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "de", Phrase = "Sign in", Translation = "Anmelden" });
			// Translations are keyed by language and phrase; the full list for one language gives
			// its phrases in the order added.
			Assert.Equal(new[] { "Se connecter", "Se déconnecter" }, ClientFunctions.GetFullTranslation(info, "fr").Select(t => t.Translation));
			// GetTranslation looks up by IsoCode and PropertyType, which match LangID and Phrase
			// when writing.
			Assert.Equal("Anmelden", ClientFunctions.GetTranslation(info, new Translation { IsoCode = "de", PropertyType = "Sign in" }));
			ClientFunctions.SetLanguageInUse(info, "cy", true);
			// Once "cy" is switched on, the false listing gives English and Welsh, and the true
			// listing gives three languages.
			Assert.Equal(new[] { "English", "Welsh" }, ClientFunctions.getLanguages(info, false).Select(l => l.Name));
			Assert.Equal(3, ClientFunctions.getLanguages(info, true).Count);
		}

		[Fact]
		public void BitmapsAreWrittenBelowTheDatastoreAndListedAsApplicationFiles()
		{
			var info = _core.Connect();
			// The Windows-style paths are not written as given: the server keeps the files below
			// its own folder.
			Assert.True(ClientFunctions.ExportBitmapToFilePath(info, new BitmapExport { Bitmap = "AAEC", FilePath = @"C:\Applications\Kiosk\logo.bmp" }));
			Assert.True(ClientFunctions.ExportBitmapToFilePath(info, new BitmapExport { Bitmap = "AwQF", FilePath = @"C:\Applications\Kiosk\images\badge.bmp" }));
			// Files under the application's folder are returned keyed by their path below that
			// folder.
			Assert.Equal("AAEC", ClientFunctions.ReturnApplicationFiles(info, "Kiosk")["logo.bmp"]);
			// DeleteFileAtPath takes a relative Uri with forward slashes from the server's folder.
			ClientFunctions.DeleteFileAtPath(info, new Uri("Applications/Kiosk/logo.bmp", UriKind.Relative));
			// A file in a subfolder is keyed with a forward slash, and only the file that was not
			// deleted remains.
			Assert.Equal(new[] { "images/badge.bmp" }, ClientFunctions.ReturnAppFileList(info, "Kiosk").Keys);
			// The last start-up must fall within the past hour, which the fixture's start does.
			Assert.InRange(ClientFunctions.GetDatastoreLastStartUp(info), DateTime.Now.AddHours(-1), DateTime.Now);
		}

		[Fact]
		public void BackupsWriteTheStoreBelowTheDatastoresFolder()
		{
			var info = _core.Connect();
			Assert.True(ClientFunctions.BackupDatabase(info, @"C:\Backups\Night", false));
			// The call without a path is only checked for success; its output is not inspected.
			Assert.True(ClientFunctions.BackupDatabase(info));
			Assert.False(ClientFunctions.IsDatabaseBackupRunning(info));
			var night = Assert.Single(Directory.GetFiles(Path.Combine(_core.Folder, "Backups", "Night")));
			// The backup contains the seed's data, found here as a pupil's first name written as a
			// JSON string.
			Assert.Contains("\"Amelia\"", File.ReadAllText(night));
			// The database name comes back with its JSON quotes.
			Assert.Equal("\"seed\"", ClientFunctions.GetCurrentDatabaseName(info));
		}

		[Fact]
		public void IncidentsAndChecksAreKept()
		{
			var info = _core.Connect();
			ClientFunctions.AddIncident(info, new Incident { PersonID = "P-1001", IncidentType = "Bullying", IncidentDate = new DateTime(2026, 1, 12, 10, 0, 0), Details = "Playground" });
			ClientFunctions.AddIncident(info, new Incident { PersonID = "P-1002", IncidentType = "Injury", IncidentDate = new DateTime(2026, 2, 2, 13, 0, 0), Details = "Fell on stairs" });
			// The range holds only the incident from its month.
			var january = ClientFunctions.GetIncidentsByDateRange(info, new DateTime(2026, 1, 1), new DateTime(2026, 1, 31));
			Assert.Equal("Playground", january.Single().Details);
			Assert.Equal("Injury", ClientFunctions.GetIncidentByPersonId(info, "P-1002").Single().IncidentType);
			ClientFunctions.DeleteIncident(info, january[0].ID);
			// After the deletion only Injury is listed, so the types come from the incidents still
			// held.
			Assert.Equal(new[] { "Injury" }, ClientFunctions.IncidentTypes(info));

			ClientFunctions.AddCheck(info, new Check { CheckName = "DBS Enhanced" });
			ClientFunctions.AddCheck(info, new Check { CheckName = "First Aid" });
			// Checks are listed in the order added, so index 1 is the second check.
			var checks = ClientFunctions.ListChecks(info);
			ClientFunctions.AddDBSCheck(info, new DBSChecks { DBSID = "S-2001", CheckID = checks[0].CheckID, CheckDate = new DateTime(2025, 9, 1) });
			ClientFunctions.AddDBSCheck(info, new DBSChecks { DBSID = "S-2002", CheckID = checks[1].CheckID, CheckDate = new DateTime(2025, 9, 2) });
			// Deleting a check also removes the DBS checks that use it, so only S-2001's remains.
			ClientFunctions.DeleteCheck(info, checks[1].CheckID);
			Assert.Equal(new[] { "DBS Enhanced" }, ClientFunctions.ListChecks(info).Select(c => c.CheckName));
			Assert.Equal("S-2001", ClientFunctions.GetDbsChecks(info).Single().DBSID);
		}

		[Fact]
		public void SitesAreAddedRenamedListedAndDeleted()
		{
			var info = _core.Connect();
			var north = ClientFunctions.AddSite(info, new SiteInfo { Name = "North Campus" })["SiteID"];
			var south = ClientFunctions.AddSite(info, new SiteInfo { Name = "South Campus" })["SiteID"];
			// AddSite with an existing SiteID renames that site instead of adding another.
			ClientFunctions.AddSite(info, new SiteInfo { SiteID = north, Name = "North Annexe" });
			Assert.Equal("North Annexe", ClientFunctions.GetSite(info, north).Name);
			ClientFunctions.DeleteSite(info, south);
			var names = ClientFunctions.GetSites(info).Select(s => s.Name).ToList();
			// The seed's own site stays; only this test's sites have "Campus" or "Annexe" in their
			// names.
			Assert.Contains("Example Academy", names);
			Assert.Equal(new[] { "North Annexe" }, names.Where(n => n.Contains("Campus") || n.Contains("Annexe")));
		}

		[Fact]
		public void MISRulesAreAddedListedAndDeleted()
		{
			var info = _core.Connect();
			var late = ClientFunctions.AddMISRule(info, new MISRule { Name = "Late", Rule = "IN after 09:00 => L" })["ID"];
			ClientFunctions.AddMISRule(info, new MISRule { Name = "Present", Rule = "IN before 09:00 => /" });
			ClientFunctions.DeleteMISRule(info, late);
			// Only the rule not deleted remains, so no other test may leave MIS rules on the
			// server.
			Assert.Equal(new[] { "Present" }, ClientFunctions.GetMISRules(info).Select(r => r.Name));
		}

		[Fact]
		public void DashboardLayoutsNameTheWidgetsInUse()
		{
			var info = _core.Connect();
			int clock = int.Parse(ClientFunctions.AddWidget(info, new Widget { Name = "Clock" })["ID"]), roll = int.Parse(ClientFunctions.AddWidget(info, new Widget { Name = "Fire roll" })["ID"]);
			var user = Guid.NewGuid().ToString();
			// The layout names the clock's ID inside its JSON, which is how WidgetInUse finds the
			// clock and not the roll widget.
			var layout = ClientFunctions.AddDashboardLayout(info, new DashboardLayout { UserID = user, Layout = "[{\"widget\":" + clock + "}]" })["ID"];
			Assert.Equal((true, false), (ClientFunctions.WidgetInUse(info, clock), ClientFunctions.WidgetInUse(info, roll)));
			// The layout is found by the user ID it was saved for.
			Assert.Equal(layout, ClientFunctions.GetDashboardLayoutByUserID(info, user).ID);
			Assert.Contains(layout, ClientFunctions.GetDashboardLayouts(info).Select(l => l.ID));

			ClientFunctions.DeleteDashboardLayout(info, layout);
			ClientFunctions.DeleteWidget(info, roll.ToString());
			// With the layout gone no layout names the clock, and the user's lookup gives null.
			Assert.False(ClientFunctions.WidgetInUse(info, clock));
			Assert.Null(ClientFunctions.GetDashboardLayoutByUserID(info, user));
			var widgets = ClientFunctions.GetAllWidgets(info).Select(w => w.Name).ToList();
			Assert.Contains("Clock", widgets);
			// The clock stays after the roll widget is deleted.
			Assert.DoesNotContain("Fire roll", widgets);
		}

		[Fact]
		public async Task ProcessedSystemErrorsArePurgedBeforeATime()
		{
			var info = _core.Connect();
			int jammed = int.Parse(ClientFunctions.AddSystemError(info, new SystemError { ErrorCode = 51, Message = "Scanner jammed", Image = "jam" })["ID"]);
			int reset = int.Parse(ClientFunctions.AddSystemError(info, new SystemError { ErrorCode = 52, Message = "Scanner reset", Image = "reset" })["ID"]);
			ClientFunctions.SetSystemErrorProcessed(info, jammed);
			// The delays place the cut-off strictly after the first error is processed and
			// strictly before the second.
			await Task.Delay(50);
			var before = DateTime.Now;
			await Task.Delay(50);
			ClientFunctions.SetSystemErrorProcessed(info, reset);
			// Only errors processed before the cut-off are purged, so the first error's image is
			// gone and the second's remains.
			Assert.Equal("OK", ClientFunctions.PurgeSystemErrorsBefore(info, before)["response"]);
			Assert.Throws<global::System.Net.WebException>(() => ClientFunctions.GetErrorImage(info, jammed));
			Assert.Equal("reset", ClientFunctions.GetErrorImage(info, reset));
		}

		[Fact]
		public void IncidentsAreFoundByTypeAndTheirLocationsListed()
		{
			var info = _core.Connect();
			var first = ClientFunctions.AddIncident(info, new Incident { PersonID = "P-1001", IncidentType = "Near miss", IncidentDate = new DateTime(2026, 3, 2), Details = "Door" })["ID"];
			var second = ClientFunctions.AddIncident(info, new Incident { PersonID = "P-1002", IncidentType = "Near miss", IncidentDate = new DateTime(2026, 3, 3), Details = "Stairs" })["ID"];
			Assert.Equal(new[] { "P-1001", "P-1002" }, ClientFunctions.GetIncidentByType(info, "Near miss").Select(i => i.PersonID));
			// Locations are a fixed list from the seed, in its order.
			Assert.Equal(new[] { "Playground", "Corridor", "School trip" }, ClientFunctions.IncidentLocations(info));
			ClientFunctions.DeleteIncident(info, first);
			ClientFunctions.DeleteIncident(info, second);
			// With both incidents deleted, the type search gives an empty list.
			Assert.Empty(ClientFunctions.GetIncidentByType(info, "Near miss"));
		}

		[Fact]
		public void ExternalMarksAreListedByExceptionState()
		{
			var info = _core.Connect();
			var late = ClientFunctions.AddExternalMark(info, new ExternalMark { PupilID = "P-1002", MarkType = "Gate", Mark = "L", MarkDate = DateTime.Today, ExceptionState = true })["ID"];
			var onTime = ClientFunctions.AddExternalMark(info, new ExternalMark { PupilID = "P-1001", MarkType = "Gate", Mark = "/", MarkDate = DateTime.Today })["ID"];
			// Only the mark added with ExceptionState true is listed as an exception.
			Assert.Equal(late, Assert.Single(ClientFunctions.GetExternalMarksByExceptionState(info, true)).ID);
			// The mark added without ExceptionState counts as not an exception.
			Assert.Contains(onTime, ClientFunctions.GetExternalMarksByExceptionState(info, false).Select(m => m.ID));
			ClientFunctions.DeleteExternalMark(info, int.Parse(late));
			ClientFunctions.DeleteExternalMark(info, int.Parse(onTime));
			// Both marks are deleted so other tests' mark listings stay as they expect.
			Assert.Empty(ClientFunctions.GetExternalMarksByExceptionState(info, true));
		}

		[Fact]
		public void OrdersBadgeOrdersAndSavedBadgeOrdersAreKept()
		{
			var info = _core.Connect();
			var paper = ClientFunctions.AddOrder(info, new Order { OrderDate = new DateTime(2026, 1, 5), Details = "Badge paper" })["ID"];
			ClientFunctions.AddOrder(info, new Order { OrderDate = new DateTime(2026, 1, 6), Details = "Lanyards" });
			ClientFunctions.DeleteOrder(info, paper);
			// Deleting the paper order leaves only the lanyards order.
			Assert.Equal(new[] { "Lanyards" }, ClientFunctions.GetOrders(info).Select(o => o.Details));

			// The proposed new badge orders include seed record S-2001 but never S-2003.
			var grace = ClientFunctions.NewDBSBadgeOrder(info).Single(o => o.DBSID == "S-2001");
			Assert.DoesNotContain(ClientFunctions.NewDBSBadgeOrder(info), o => o.DBSID == "S-2003");
			var staff = ClientFunctions.AddBadgeOrder(info, grace)["ID"];
			ClientFunctions.AddBadgeOrder(info, new BadgeOrder { BadgeType = "Contractor", DBSID = "S-2003", OrderDate = DateTime.Today });
			// Once its badge order is added, S-2001 drops out of the proposals.
			Assert.DoesNotContain(ClientFunctions.NewDBSBadgeOrder(info), o => o.DBSID == "S-2001");
			// The saved order is taken while both badge orders exist.
			var january = ClientFunctions.AddSavedBadgeOrder(info, new SavedBadgeOrder { Name = "January" })["ID"];
			ClientFunctions.DeleteBadgeOrder(info, staff);
			// GetBadgeOrders filters by BadgeType, and the DBS order is gone after its deletion.
			Assert.Empty(ClientFunctions.GetBadgeOrders(info, "DBS"));
			Assert.Equal("S-2003", ClientFunctions.GetBadgeOrders(info, "Contractor").Single().DBSID);
			// The saved order still lists both records after one of its badge orders was deleted.
			Assert.Equal(new[] { "S-2001", "S-2003" }, ClientFunctions.GetSavedBadgeOrder(info, january).Select(o => o.DBSID));
			Assert.Equal("January", ClientFunctions.GetSavedBadgeOrders(info).Single().Name);
			ClientFunctions.DeleteSavedBadgeOrder(info, january);
			// Deleting the saved order leaves none, so no other test may keep saved badge orders.
			Assert.Empty(ClientFunctions.GetSavedBadgeOrders(info));
		}

		[Fact]
		public void DepartmentsWorkingHoursAreKeptByDayAndAbsenceTypesDeleted()
		{
			var info = _core.Connect();
			var office = ClientFunctions.AddDepartment(info, new SelvoNia.Structures.Department { Name = "Office" })["ID"];
			// Working hours are keyed here by the department's ID in the DBSID field.
			ClientFunctions.AddWorkingHours(info, new List<WorkingHours>
			{
				new WorkingHours { DBSID = office, Day = DayOfWeek.Monday, StartTime = "08:00", EndTime = "16:00" },
				new WorkingHours { DBSID = office, Day = DayOfWeek.Tuesday, StartTime = "08:00", EndTime = "16:00" },
			});
			// Adding Monday again replaces the earlier Monday entry and leaves Tuesday as it was.
			ClientFunctions.AddWorkingHours(info, new List<WorkingHours> { new WorkingHours { DBSID = office, Day = DayOfWeek.Monday, StartTime = "09:00", EndTime = "17:00" } });
			Assert.Equal(new[] { (DayOfWeek.Monday, "09:00"), (DayOfWeek.Tuesday, "08:00") }, ClientFunctions.ListWorkingHours(info, office).Select(h => (h.Day, h.StartTime)).OrderBy(h => h.Item1));
			ClientFunctions.DeleteWorkingHours(info, office);
			// DeleteWorkingHours removes every day for that ID.
			Assert.Empty(ClientFunctions.ListWorkingHours(info, office));
			ClientFunctions.AddWorkingHours(info, new List<WorkingHours> { new WorkingHours { DBSID = office, Day = DayOfWeek.Friday, StartTime = "08:00", EndTime = "12:00" } });
			ClientFunctions.DeleteDepartment(info, office);
			// Deleting the department also removes the working hours stored under its ID.
			Assert.Empty(ClientFunctions.ListWorkingHours(info, office));

			string leave = ClientFunctions.AddAbsenceType(info, new AbsenceType { Name = "Leave" })["ID"], training = ClientFunctions.AddAbsenceType(info, new AbsenceType { Name = "Training" })["ID"];
			ClientFunctions.DeleteAbsenceType(info, leave);
			// Only the IDs added here are compared; the deleted type must be gone and the other
			// one still present.
			Assert.Equal(new[] { training }, ClientFunctions.ListAbsenceType(info).Select(t => t.ID).Where(id => id == leave || id == training));
			// Both absence types are removed so the earlier absence test can find exactly one
			// type.
			ClientFunctions.DeleteAbsenceType(info, training);
		}

		[Fact]
		public void ADaysMarksAndTheFormRegisterAreRead()
		{
			var info = _core.Connect();
			var day = new DateTime(2026, 3, 2);
			// One mark falls on the day and one on the next.
			var marks = new[] { ("P-1001", day.AddHours(9)), ("P-1002", day.AddDays(1).AddHours(9)) }
				.Select(m => ClientFunctions.AddExternalMark(info, new ExternalMark { PupilID = m.Item1, MarkType = "AM", Mark = "/", MarkDate = m.Item2 })["ID"]).ToList();
			// GetExternalMarksByDate matches by calendar day, so only the first mark is returned.
			Assert.Equal(new[] { "P-1001" }, ClientFunctions.GetExternalMarksByDate(info, day).Select(m => m.PupilID));
			// Both marks are deleted so other tests' external-mark listings stay as they expect.
			marks.ForEach(id => ClientFunctions.DeleteExternalMark(info, int.Parse(id)));

			ClientFunctions.WriteClassMarkSessionMarks(info, new List<ClassMarkSessionMark>
			{
				new ClassMarkSessionMark { FormID = "8C", PupilID = "P-1001", Session = "PM", Mark = "L" },
				new ClassMarkSessionMark { FormID = "8C", PupilID = "P-1002", Session = "PM", Mark = "/" },
			});
			// Filtered to the PM session, which only this test writes; the register also holds the
			// morning marks of other tests.
			var register = ClientFunctions.GetEntireAttendance(info).Where(a => a.Session == "PM").ToList();
			// MISID comes from the pupil's seed record, "5001" for P-1001.
			Assert.Equal(("L", "5001"), register.Where(a => a.PupilID == "P-1001").Select(a => (a.Mark, a.MISID)).Single());
			Assert.Equal(("/", "5002"), register.Where(a => a.PupilID == "P-1002").Select(a => (a.Mark, a.MISID)).Single());
		}

		[Fact]
		public void GuidesAndTheTranslatedPhrasesAreListed()
		{
			var info = _core.Connect();
			var guides = ClientFunctions.GetGuideList(info);
			// The guides come from the seed, in its order.
			Assert.Equal(new[] { "Signing in a visitor", "Running a fire roll call" }, guides.Select(g => g.Name));
			// A guide's text is fetched by its ID.
			Assert.StartsWith("Open the evacuation list", ClientFunctions.GetGuide(info, guides[1].ID));

			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "cy", Phrase = "Sign out", Translation = "Allgofnodi" });
			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "pl", Phrase = "Sign out", Translation = "Wyloguj" });
			ClientFunctions.UpdateTranslation(info, new TranslatedPhrase { LangID = "pl", Phrase = "Late", Translation = "Spóźniony" });
			// GetUniquePhrases lists each phrase once, even though several languages translate
			// "Sign out".
			var phrases = ClientFunctions.GetUniquePhrases(info);
			Assert.Equal(new[] { "Late", "Sign out" }, phrases.Where(p => p == "Sign out" || p == "Late").OrderBy(p => p));
		}
	}
}
