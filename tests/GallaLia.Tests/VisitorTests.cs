/*
 * Tests that drive the visitor, pre-booking, signature, photo and custom-question calls of
 * ClientFunctions against the shared core, always through connection info from _core.Connect().
 * Each test creates its own records, mostly keyed by fresh GUIDs or IDs returned by the add calls,
 * then reads them back through other calls. Because the core is shared, most checks look for the
 * test's own IDs or names with Contains instead of counting whole lists. Timed queries use windows
 * from one second before the test's first write to one second after its last, so the test's own
 * writes fall inside them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using GallaLia.People;
using GallaLia.Visitors;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>
	/// Every class in the "Core" collection shares one fixture instance, and xUnit does not run
	/// these tests in parallel with each other.
	/// </summary>
	[Collection("Core")]
	public class VisitorTests
	{
		/// <summary>
		/// Passed as the site argument to the current-visitor listing, the dated listing and the
		/// second sign-in.
		/// </summary>
		const string Site = "00000000-0000-0000-0000-000000000000";
		readonly CoreStandIn _core;
		/// <summary>
		/// xUnit injects the collection's shared fixture here, so every test reaches the same core.
		/// </summary>
		public VisitorTests(CoreStandIn core) => _core = core;

		[Fact]
		public void SignedInVisitorsAreListedUntilTheySignOut()
		{
			var info = _core.Connect();
			var from = DateTime.Now.AddSeconds(-1);
			var kim = new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = Guid.NewGuid().ToString(), VisitorName = "Kim Lee", Visiting = "Grace Okafor" } };
			var raj = new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = Guid.NewGuid().ToString(), VisitorName = "Raj Patel", CompanyName = "Lift Services Ltd" } };

			ClientFunctions.SignInVisitor(info, kim);
			ClientFunctions.SignInVisitor(info, raj);
			raj.BasicDetails.LastLocation = "Side Gate";
			ClientFunctions.SignVisitorOut(info, raj);

			// Only IDs are compared, since visitors signed in by other tests may also be listed.
			var signedIn = ClientFunctions.getCurrentlySignedInVisitors(info, false, false, Site).Select(v => v.BasicDetails.VisitorID).ToList();
			Assert.Contains(kim.BasicDetails.VisitorID, signedIn);
			Assert.DoesNotContain(raj.BasicDetails.VisitorID, signedIn);
			var left = ClientFunctions.GetVisitorDetailsById(info, raj.BasicDetails.VisitorID, false, false).BasicDetails;
			Assert.Equal(("OUT", "Side Gate", "Lift Services Ltd"), (left.LastActivity, left.LastLocation, left.CompanyName));
			// Both visitors appear, including the one who signed out, so a sign-out counts as a
			// change inside the window.
			var changed = ClientFunctions.GetVisitorsChanged(info, from, DateTime.Now.AddSeconds(1)).Select(v => v.BasicDetails.VisitorName).ToList();
			Assert.Contains("Kim Lee", changed);
			Assert.Contains("Raj Patel", changed);
		}

		[Fact]
		public void FeedbackDetailsAreKeptAndListedForTheQuickPick()
		{
			var info = _core.Connect();
			var from = DateTime.Now.AddSeconds(-1);
			var eve = new BasicVisitorDetails { VisitorID = Guid.NewGuid().ToString(), VisitorName = "Eve Stone", CompanyName = "Stone Glazing" };
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = eve });
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = Guid.NewGuid().ToString(), VisitorName = "Finn Ray", CompanyName = "Ray Roofing" } });
			// The update carries only the ID and a new company. Later checks show that the name is
			// kept, the company is replaced and the visitor is still IN.
			Assert.True(ClientFunctions.UpdateVisitorFeedbackDetails(info, new BasicVisitorDetails { VisitorID = eve.VisitorID, CompanyName = "Stone & Sons" }));

			var to = DateTime.Now.AddSeconds(1);
			var companies = ClientFunctions.GetVisitorCompanyList(info, from, to);
			Assert.Contains("Ray Roofing", companies);
			Assert.Contains("Stone & Sons", companies);
			// The replaced company name is gone, so the list is built from current values rather
			// than from every value ever stored.
			Assert.DoesNotContain("Stone Glazing", companies);
			Assert.Contains(ClientFunctions.GetVisitorNameList(info, from, to), q => q.VisitorName == "Eve Stone" && q.CompanyName == "Stone & Sons");
			Assert.Equal("IN", ClientFunctions.GetVisitorDetailsById(info, eve.VisitorID, false, false).BasicDetails.LastActivity);
		}

		[Fact]
		public void PrebookedVisitorsAreListedByDayWithTheirActivityAndDeleted()
		{
			var info = _core.Connect();
			var day = new DateTime(2031, 3, 4);
			var guest = new BasicPreBookedDetails { FirstName = "Nina", Surname = "Cole", DBSID = "S-2001", Expected = day.AddHours(10), DateOfInvitation = day.AddDays(-7) };
			var attendee = new BasicPreBookedDetails { FirstName = "Owen", Surname = "Hale", EventName = "Open Evening", Expected = day.AddHours(18) };

			// The returned dictionary's "PreBookedID" entry is the new booking's ID, used for all
			// later calls.
			var guestId = ClientFunctions.AddPrebookedVisitor(info, guest)["PreBookedID"];
			var attendeeId = ClientFunctions.AddPrebookedVisitor(info, attendee)["PreBookedID"];
			// An offset of 10.1 hours is 10:06 on the same day, so the action falls inside the day
			// window, and its location becomes the listed LastLocation.
			ClientFunctions.AddPrebookedAction(info, new VisitorActivity { PreBookedID = guestId, Action = "IN", ActionDateTime = day.AddHours(10.1), Location = "Main Reception" });

			// With these flags only the booking with an IN action is returned; the attendee with
			// no activity is left out.
			var guests = ClientFunctions.GetPrebookedVisitors(info, day, day, true, false, true, false);
			var listed = Assert.Single(guests);
			Assert.Equal(("Nina", "Main Reception"), (listed.BasicDetails.FirstName, listed.BasicDetails.LastLocation));
			Assert.Equal("IN", Assert.Single(listed.Activity).Action);
			Assert.Equal("Open Evening", ClientFunctions.GetPrebookDetailsById(info, attendeeId).BasicDetails.EventName);
			ClientFunctions.DeletePrebookedVisitor(info, guestId);
			// With the other flag set, the attendee with no activity is listed, and the deleted
			// guest no longer is.
			Assert.Equal(attendeeId, Assert.Single(ClientFunctions.GetPrebookedVisitors(info, day, day, true, true, false, false)).BasicDetails.PreBookedID);
		}

		[Fact]
		public void VisitorSignaturesAreKeptByVisitorUntilDeleted()
		{
			var info = _core.Connect();
			var ids = new[] { Guid.NewGuid().ToString(), Guid.NewGuid().ToString() };
			foreach (var id in ids)
				ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = id, VisitorName = "Signer" } });
			ClientFunctions.AddVisitorSignature(info, ids[0], "c2lnbmVkMQ");
			ClientFunctions.AddVisitorSignature(info, ids[1], "c2lnbmVkMg");

			Assert.Equal("c2lnbmVkMQ", ClientFunctions.GetVisitorSignature(info, ids[0])["Signature"]);
			ClientFunctions.DeleteVisitorSignature(info, ids[0]);
			// Only IDs still holding a signature come back, as ID and signature pairs; the deleted
			// one is simply absent.
			Assert.Equal(new[] { (ids[1], "c2lnbmVkMg") }, ClientFunctions.GetVisitorSignatures(info, ids.ToList()).Select(s => (s.ID, s.Signature)));
			// Deleting a signature leaves the visitor's activity untouched.
			Assert.Equal("IN", ClientFunctions.GetLastVisitorActivity(info, ids[1])["LastActivity"]);
		}

		[Fact]
		public void PrebookedVisitorsSignInTheFirstTimeWithTheirAnswersAndPhoto()
		{
			var info = _core.Connect();
			var day = new DateTime(2031, 4, 5);
			var id = ClientFunctions.AddPrebookedVisitor(info, new BasicPreBookedDetails { FirstName = "Pia", Surname = "Moss", Expected = day.AddHours(9) })["PreBookedID"];
			ClientFunctions.AddPrebookedVisitor(info, new BasicPreBookedDetails { FirstName = "Rex", Surname = "Hart", Expected = day.AddHours(11) });
			// The stored booking is fetched first, so the first sign-in sends its real details
			// plus the photo, location and answers added below.
			var pia = ClientFunctions.GetPrebookDetailsById(info, id);
			(pia.BasicDetails.LastLocation, pia.Image) = ("Main Reception", "cGlh");
			pia.Answers = new List<CustomAnswers> { new CustomAnswers { QuestionID = 1, Answer = "Yes" } };
			ClientFunctions.SignInPrebookedFirstTime(info, pia);

			Assert.Equal("Yes", Assert.Single(ClientFunctions.GetPrebookQuestionsById(info, id).Answers).Answer);
			// Sorting by first name puts the booking signed in here at index 0 and the untouched
			// booking at index 1.
			var listed = ClientFunctions.GetPrebookedVisitorsImg(info, day, day, true, false, true, false).OrderBy(p => p.BasicDetails.FirstName).ToList();
			Assert.Equal(("cGlh", "IN", "Main Reception"), (listed[0].Image, Assert.Single(listed[0].Activity).Action, listed[0].Activity[0].Location));
			// The other booking is listed with these flags even without any activity, and its
			// Image stays null.
			Assert.Equal(("Rex", null), (listed[1].BasicDetails.FirstName, listed[1].Image));
		}

		[Fact]
		public void VisitorsAreFoundByNameSignedBackInAndDeletedWithTheirPhotos()
		{
			var info = _core.Connect();
			var from = DateTime.Now.AddSeconds(-1);
			string uma = Guid.NewGuid().ToString(), vic = Guid.NewGuid().ToString();
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = uma, VisitorName = "Uma Quill" } });
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = vic, VisitorName = "Vic Quill" } });
			ClientFunctions.addVisitorPhoto(info, new VisitorImage { VisitorID = uma, Image = "dW1h" });
			// Vic's activity is removed and then he signs in again at a new location, which
			// becomes his latest state.
			ClientFunctions.DeleteVisitorActivity(info, vic);
			ClientFunctions.SignVisitorInAgain(info, vic, "Side Gate", Site);

			// A lowercase search matches capitalised names, so name matching ignores case. The
			// results are sorted because no order is assumed.
			Assert.Equal(new[] { "Uma Quill", "Vic Quill" }, ClientFunctions.VisitorsNamed(info, "quill").Select(v => v.VisitorName).OrderBy(n => n));
			// Only one of the two visitors has a photo, so exactly one image comes back.
			Assert.Equal("dW1h", Assert.Single(ClientFunctions.GetVisitorPhotos(info, new getVisitorPhotosRequest { VisitorIDs = new List<string> { uma, vic } })).Image);
			// The first entry is expected to be the visitor who signed in most recently, under
			// these flags.
			var newest = ClientFunctions.getVisitorDetailsByDate(info, from, DateTime.Now.AddSeconds(1), false, false, true, Site).First().BasicDetails;
			Assert.Equal((vic, "IN", "Side Gate"), (newest.VisitorID, newest.LastActivity, newest.LastLocation));
			ClientFunctions.DeleteVisitor(info, uma);
			Assert.Equal(new[] { "Vic Quill" }, ClientFunctions.VisitorsNamed(info, "quill").Select(v => v.VisitorName));
		}

		[Fact]
		public async Task PrebooksTakeAnswersCommentsAndKnowTheirSignIns()
		{
			var info = _core.Connect();
			var guestId = ClientFunctions.AddPrebookedVisitor(info, new BasicPreBookedDetails { FirstName = "Pia", Surname = "Roe", EMailAddress = "pia@roe.example", Expected = DateTime.Today })["PreBookedID"];
			var otherId = ClientFunctions.AddPrebookedVisitor(info, new BasicPreBookedDetails { FirstName = "Ray", Surname = "Roe", Expected = DateTime.Today })["PreBookedID"];
			ClientFunctions.AddPrebookedAction(info, new VisitorActivity { PreBookedID = guestId, Action = "IN", ActionDateTime = DateTime.Now, Location = "Main Reception" });

			// This depends on questions with IDs 1 and 2 already existing in the core: with the
			// first flag false only 2 is returned, and with it true 1 is returned as well.
			Assert.Equal(new[] { 2 }, ClientFunctions.GetQuestions(info, false, false).Select(q => q.QuestionID));
			Assert.Equal(new[] { 1, 2 }, ClientFunctions.GetQuestions(info, true, false).Select(q => q.QuestionID));
			// LinkID ties the answer to the booking, so GetPrebookDetailsById returns it in
			// Answers.
			ClientFunctions.AddAnswer(info, new CustomAnswers { QuestionID = 1, LinkID = guestId, Answer = "Yes" });
			ClientFunctions.UpdateComments(info, guestId, "Bring ID");
			var guest = ClientFunctions.GetPrebookDetailsById(info, guestId);
			Assert.Equal(("Yes", "Bring ID"), (Assert.Single(guest.Answers).Answer, guest.BasicDetails.Comments));
			// Only the booking that has an IN action reports previous sign-ins; the string ID is
			// parsed into the Guid this call expects.
			Assert.True(await PrebookVisitorFunctions.HasPreviousSignIns(info, Guid.Parse(guestId)));
			Assert.False(await PrebookVisitorFunctions.HasPreviousSignIns(info, Guid.Parse(otherId)));
			Assert.Equal("OK", VisitorFunctions.SendPrebookCovidApprovalNotification(info, guestId)["response"]);
		}

		[Fact]
		public async Task CustomQuestionsAreAddedOrderedUsedAndDeleted()
		{
			var info = _core.Connect();
			var badge = int.Parse(ClientFunctions.AddCustomQuestion(info, new CustomQuestions { Question = "Badge returned?", Retired = true })["QuestionID"]);
			var car = int.Parse(ClientFunctions.AddCustomQuestion(info, new CustomQuestions { Question = "Car on site?", Retired = true })["QuestionID"]);
			// Maps question ID to position: car at 1 and badge at 2, so the listing orders car
			// before badge. The Where keeps other questions out of the comparison.
			await QuestionAnswer.QuestionAnswer.UpdateQuestionIndex(info, new Dictionary<int, int> { [badge] = 2, [car] = 1 });
			Assert.Equal(new[] { car, badge }, ClientFunctions.GetQuestions(info, true, true).Select(q => q.QuestionID).Where(id => id == badge || id == car));

			ClientFunctions.AddEvent(info, new EventDetails { EventName = "Open Evening 2031", StartDate = new DateTime(2031, 6, 1, 18, 0, 0), Questions = new List<CustomQuestions> { new CustomQuestions { QuestionID = badge } } });
			ClientFunctions.AddAnswer(info, new CustomAnswers { QuestionID = car, LinkID = "V-3002", Answer = "Yes" });
			Assert.Equal((true, false), (ClientFunctions.IsCustomQuestionUsedInEvents(info, badge), ClientFunctions.IsCustomQuestionUsedInEvents(info, car)));
			Assert.Equal((false, true), (ClientFunctions.HasQuestionBeenUsed(info, badge), ClientFunctions.HasQuestionBeenUsed(info, car)));
			ClientFunctions.DeleteCustomQuestion(info, badge);
			ClientFunctions.DeleteCustomQuestion(info, car);
			// Both questions are deleted, including the one that has an answer.
			Assert.DoesNotContain(ClientFunctions.GetQuestions(info, true, true), q => q.QuestionID == badge || q.QuestionID == car);
		}

		[Fact]
		public async Task VisitorListsCommentsAndTheLatestSignInForAStaffMember()
		{
			var info = _core.Connect();
			// The returned "ID" entry is later parsed as a Guid to look up this staff member's
			// latest visitor sign-in.
			var host = ClientFunctions.AddDBSRecord(info, new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = "Noor", Surname = "Test", MemberOfStaff = true, EnableRecord = true } })["ID"];
			string ivy = Guid.NewGuid().ToString(), jon = Guid.NewGuid().ToString();
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = ivy, VisitorName = "Ivy Ray", Visiting = "Noor Test" } });
			ClientFunctions.SignInVisitor(info, new ExtendedVisitorDetails { BasicDetails = new BasicVisitorDetails { VisitorID = jon, VisitorName = "Jon Ray", Visiting = "Noor Test" } });
			ClientFunctions.addVisitorPhoto(info, new VisitorImage { VisitorID = ivy, Image = "aXZ5" });
			Assert.Equal("OK", ClientFunctions.UpdateVisitorComment(info, new VisitorComment { VisitorID = jon, Comment = "Left an umbrella" })["response"]);
			// An unknown visitor ID surfaces as a WebException rather than as a response value.
			Assert.Throws<WebException>(() => ClientFunctions.UpdateVisitorComment(info, new VisitorComment { VisitorID = "V-none", Comment = "?" }));

			// With the last flag true, Picture holds the stored photo, and it is null for the
			// visitor without one.
			var today = ClientFunctions.GetFullVisitorList(info, DateTime.Today, DateTime.Today, true).Where(v => v.BasicDetails.VisitorID == ivy || v.BasicDetails.VisitorID == jon).ToList();
			Assert.Equal(new[] { "aXZ5", null }, today.OrderBy(v => v.BasicDetails.VisitorName).Select(v => v.Picture));
			var all = ClientFunctions.GetFullVisitorList(info, new DateTime(2000, 1, 1), DateTime.Today.AddYears(10), false);
			// FirstVisitorDate should equal the earliest LastActivityTime across a range wide
			// enough to cover every visitor.
			Assert.Equal(all.Min(v => v.BasicDetails.LastActivityTime), ClientFunctions.FirstVisitorDate(info));
			// This call takes a NetworkInfo built only from the fixture's base URL. Its result
			// must match the latest sign-in of the two visitors who named this staff member in
			// Visiting.
			var latest = await ClientFunctions.GetLatestVisitorSignInTimeByDBSIDAsync(new NetworkInfo { baseUrl = _core.BaseUrl }, Guid.Parse(host));
			Assert.Equal(today.Max(v => v.BasicDetails.LastActivityTime), latest);
		}
	}
}
