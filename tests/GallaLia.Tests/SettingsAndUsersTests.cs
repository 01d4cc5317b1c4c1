using System;
using System.Linq;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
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
			var suspended = ClientFunctions.SetUserPermission(info, ada, "Suspended", "1");

			Assert.True(suspended.Suspended);
			Assert.Equal("bkay", ClientFunctions.GetUserByEmail(info, "ben@school.example").UserName);
			var enabled = Users.NorleTraUserFunctions.GetAllNorleTraUsers(info, false).Select(u => u.DBSID).ToList();
			Assert.Contains(ben.DBSID, enabled);
			Assert.DoesNotContain(ada.DBSID, enabled);
			ClientFunctions.SuspendUser(info, ada, false);
			Assert.False(ClientFunctions.GetUserByID(info, ada.DBSID).Suspended);
		}
	}
}
