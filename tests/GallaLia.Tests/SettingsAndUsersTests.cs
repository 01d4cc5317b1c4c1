/*
 * Tests site settings, users and their permissions, password reset codes, system rules, queued MIS
 * update requests with the MIS and remote-access self-tests, and per-user settings. Setting names
 * are written with angle brackets around them and are passed the same way to every get, delete and
 * check call. The MIS and remote-access checks read settings already held in the store, and the
 * test that blanks the connect key writes a value back before it ends.
 */
using System;
using System.Linq;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>
	/// Like the other Core collection classes, this one shares the fixture's store and runs one
	/// test at a time.
	/// </summary>
	[Collection("Core")]
	public class SettingsAndUsersTests
	{
		readonly CoreStandIn _core;
		public SettingsAndUsersTests(CoreStandIn core) => _core = core;

		[Fact]
		public void SettingsAreSetReadListedAndDeleted()
		{
			var info = _core.Connect();

			ClientFunctions.SetSetting(info, "<PeopleTestColour>", "green");
			ClientFunctions.SetSetting(info, "<PeopleTestSize>", "12");

			Assert.Equal("green", ClientFunctions.GetSetting(info, "<PeopleTestColour>")["SettingValue"]);
			Assert.Equal("12", ClientFunctions.GetAllSettings(info)["<PeopleTestSize>"]);
			ClientFunctions.DelSetting(info, "<PeopleTestSize>");
			// GetSetting returns a dictionary that holds SettingValue only while the setting
			// exists, so after deletion the key is absent rather than empty.
			Assert.False(ClientFunctions.GetSetting(info, "<PeopleTestSize>").ContainsKey("SettingValue"));
			Assert.True(ClientFunctions.GetAllSettings(info).ContainsKey("<PeopleTestColour>"));
		}

		[Fact]
		public void UsersAreAddedFoundAndSuspendedThroughAPermission()
		{
			var info = _core.Connect();
			var ada = new NorleTraUser { DBSID = Guid.NewGuid().ToString(), UserName = "alovelace", Email = "ada@school.example" };
			var ben = new NorleTraUser { DBSID = Guid.NewGuid().ToString(), UserName = "bkay", Email = "ben@school.example" };

			ClientFunctions.AddUser(info, ada);
			ClientFunctions.AddUser(info, ben);
			// SetUserPermission returns the updated user; setting the Suspended permission to 1
			// turns on its Suspended flag.
			var suspended = ClientFunctions.SetUserPermission(info, ada, "Suspended", "1");

			Assert.True(suspended.Suspended);
			Assert.Equal("bkay", ClientFunctions.GetUserByEmail(info, "ben@school.example").UserName);
			// With false passed, GetAllNorleTraUsers leaves out suspended users, so ada is missing
			// while ben is listed.
			var enabled = Users.NorleTraUserFunctions.GetAllNorleTraUsers(info, false).Select(u => u.DBSID).ToList();
			Assert.Contains(ben.DBSID, enabled);
			Assert.DoesNotContain(ada.DBSID, enabled);
			// SuspendUser with false lifts the suspension again, as the record read back by id
			// shows.
			ClientFunctions.SuspendUser(info, ada, false);
			Assert.False(ClientFunctions.GetUserByID(info, ada.DBSID).Suspended);
		}

		[Fact]
		public void APasswordResetTakesOnlyTheCodeSentToThatUser()
		{
			var info = _core.Connect();
			var cy = new NorleTraUser { DBSID = Guid.NewGuid().ToString(), UserName = "cyreset", Email = "cy@school.example" };
			ClientFunctions.AddUser(info, cy);
			ClientFunctions.AddUser(info, new NorleTraUser { DBSID = Guid.NewGuid().ToString(), UserName = "direset", Email = "di@school.example" });

			// The reset code is stored against one user: another user cannot use it, a wrong code
			// makes ResetPassword return false, and once the reset succeeds the code no longer
			// checks.
			Assert.True(ClientFunctions.SendPasswordReset(info, "cyreset", "481516"));
			Assert.False(ClientFunctions.CheckPasswordReset(info, "direset", "481516"));
			Assert.True(ClientFunctions.CheckPasswordReset(info, "cyreset", "481516"));
			Assert.False(ClientFunctions.ResetPassword(info, "cyreset", "pw-1", "000000"));
			Assert.True(ClientFunctions.ResetPassword(info, "cyreset", "pw-1", "481516"));
			Assert.Equal("pw-1", ClientFunctions.GetUserByID(info, cy.DBSID).Password);
			Assert.False(ClientFunctions.CheckPasswordReset(info, "cyreset", "481516"));
		}

		[Fact]
		public void SystemRulesAreAddedListedAndDeleted()
		{
			var info = _core.Connect();
			// AddSystemRule returns the new id as a string under ID, which DeleteSystemRule takes
			// directly.
			var late = ClientFunctions.AddSystemRule(info, new SystemRule { Name = "Late after", Rule = "09:00" })["ID"];
			ClientFunctions.AddSystemRule(info, new SystemRule { Name = "Sign out all", Rule = "18:00" });
			ClientFunctions.DeleteSystemRule(info, late);
			// Exact equality assumes no other system rules are left in the store.
			Assert.Equal(new[] { ("Sign out all", "18:00") }, ClientFunctions.GetSystemRules(info).Select(r => (r.Name, r.Rule)));
		}

		[Fact]
		public void MISUpdatesAreRecordedForCheckRequestAndTestsAnswerFromTheSettings()
		{
			var info = _core.Connect();
			// Each of the four update and force calls queues a request; only the ids of the first
			// two are kept and looked up.
			var pupils = ClientFunctions.UpdatePupilsFromMIS(info)["RequestID"];
			var staff = ClientFunctions.ForceMISStaff(info)["RequestID"];
			ClientFunctions.UpdateStaffFromMIS(info);
			ClientFunctions.ForceMISPupils(info);
			var asked = ClientFunctions.CheckRequest(info, pupils);
			// CheckRequest reports the queued call's name, the MIS in use and its status; the
			// casts give the tuple string elements to compare.
			Assert.Equal(("UpdatePupilsFromMIS", "SIMS", "Queued"), ((string)asked["Request"], (string)asked["MIS"], (string)asked["Status"]));
			Assert.Equal("ForceMISStaff", ClientFunctions.CheckRequest(info, staff)["Request"]);

			var mis = ClientFunctions.MISTest(info);
			// MISTest reports whether the connect key setting holds a value only as set or not
			// set.
			Assert.Equal(("SIMS", "set"), (mis["MISUsed"], mis["SIMSConnectKey"]));
			ClientFunctions.SetSetting(info, "<SIMSConnectKey>", "");
			mis = ClientFunctions.MISTest(info);
			// With the key blanked, the response names the missing setting, angle brackets
			// included.
			Assert.Equal(("not set", "Not set: <SIMSConnectKey>"), (mis["SIMSConnectKey"], mis["response"]));
			// Writing a value back leaves the key set for later tests in the shared collection.
			ClientFunctions.SetSetting(info, "<SIMSConnectKey>", "shared key");
			var anywhere = ClientFunctions.TestAnywhere(info);
			// TestAnywhere reads its host and id from the settings, shows only whether the
			// password is set, and reports the licence state.
			Assert.Equal(("127.0.0.1:8741", "3719", "set", "no NorleTra Anywhere licence held"), (anywhere["NorletraAnywhereHost"], anywhere["NorletraAnywhereEid"], anywhere["NorletraAnywhereApiPassword"], anywhere["Licence"]));
		}

		[Fact]
		public void UserSettingsKeepOneValueForEachUserAndName()
		{
			var info = _core.Connect();
			Guid reception = Guid.NewGuid(), office = Guid.NewGuid();
			// SetUserSetting reports success as the string True.
			Assert.Equal("True", ClientFunctions.SetUserSetting(info, new UserSettings { UserID = reception, SettingName = "Theme", SettingValue = "dark" })["success"]);
			ClientFunctions.SetUserSetting(info, new UserSettings { UserID = reception, SettingName = "Theme", SettingValue = "light" });
			ClientFunctions.SetUserSetting(info, new UserSettings { UserID = reception, SettingName = "Zoom", SettingValue = "120" });
			ClientFunctions.SetUserSetting(info, new UserSettings { UserID = office, SettingName = "Theme", SettingValue = "dark" });
			// Values are kept per user and name: the second Theme for reception replaces the
			// first, the office user's Theme stays separate, and two settings come back.
			Assert.Equal(new[] { ("Theme", "light"), ("Zoom", "120") }, ClientFunctions.GetUserSettings(info, reception).Select(s => (s.SettingName, s.SettingValue)));
		}
	}
}
