using System;
using System.Collections.Generic;
using System.Linq;
using GallaLia.DoorAccess;
using SelvoNia.DoorAccessControl;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class DoorAccessTests
	{
		readonly CoreStandIn _core;
		public DoorAccessTests(CoreStandIn core) => _core = core;

		[Fact]
		public void DoorUserAssociationsAreAddedUpdatedAndDeleted()
		{
			var info = _core.Connect();
			var staff = new UserAssociation { DoorAccessID = "1001", UserID = Guid.NewGuid().ToString(), DoorType = "Paxton", UserType = "Staff", StartDate = new DateTime(2026, 1, 5) };
			staff.ID = DoorAccessFunctions.AddDoorAccessUserAssociation(info, staff)["ID"];
			var visitor = DoorAccessFunctions.AddDoorAccessUserAssociation(info, new UserAssociation { DoorAccessID = "1002", UserID = Guid.NewGuid().ToString(), DoorType = "Paxton", UserType = "Visitor" })["ID"];

			staff.DoorType = "Salto";
			DoorAccessFunctions.UpdateDoorAccessUserAssociation(info, staff);
			DoorAccessFunctions.DeleteDoorAccessUserAssociation(info, visitor);

			var held = DoorAccessFunctions.GetDoorAccessUserAssociations(info).Single();
			Assert.Equal((staff.ID, "1001", "Salto", staff.UserID), (held.ID, held.DoorAccessID, held.DoorType, held.UserID));
		}

		[Fact]
		public void DoorUsersAreMadeFromRecordsAndVisitorCardsAreLent()
		{
			var info = _core.Connect();
			DoorAccessFunctions.CreateDoorAccessUsersFromPersonnelAndPupils(info);
			var users = DoorAccessFunctions.GetUsers(info, true);
			Assert.Contains(users, u => u.NorletraUserId == "P-1001" && u.RecordType == "Pupil");
			Assert.DoesNotContain(users, u => u.NorletraUserId == "S-2003");
			var grace = users.Single(u => u.NorletraUserId == "S-2001");
			DoorAccessFunctions.UpdateCard(info, int.Parse(grace.DoorUserId), "700123", true);
			DoorAccessFunctions.DisableDoorAccessUsers(info, new List<User> { grace });
			Assert.DoesNotContain(DoorAccessFunctions.GetUsers(info, true), u => u.NorletraUserId == "S-2001");
			Assert.Equal(700123, DoorAccessFunctions.GetUsers(info, false).Single(u => u.NorletraUserId == "S-2001").TokenId);

			var visitor = Guid.NewGuid().ToString();
			var lent = DoorAccessFunctions.AssignVisitorCard(info, new UserAssociation { DoorAccessID = "9001", UserID = visitor, UserType = "Visitor" }, DateTime.Today.AddHours(17))["ID"];
			var back = DoorAccessFunctions.AssignVisitorCard(info, new UserAssociation { DoorAccessID = "9002", UserID = Guid.NewGuid().ToString(), UserType = "Visitor" }, DateTime.Today.AddHours(17))["ID"];
			DoorAccessFunctions.UnassignVisitorCard(info, "9002", back);
			Assert.Equal(new[] { (visitor, true), (null, false) }, DoorAccessFunctions.GetVisitorAccounts(info).Select(a => (a.NorletraUserId, a.ActiveAccount)));
			DoorAccessFunctions.UnassignVisitorCard(info, "9001", lent);
			Assert.DoesNotContain(DoorAccessFunctions.GetVisitorAccounts(info), a => a.ActiveAccount);

			var gate = DoorAccessFunctions.AddDoorListener(info, new DoorListener { DoorID = "1", DoorDescription = "Main Entrance", ScanType = "IN" })["ID"];
			DoorAccessFunctions.DeleteDoorListener(info, DoorAccessFunctions.AddDoorListener(info, new DoorListener { DoorID = "2" })["ID"]);
			Assert.Equal(new[] { gate }, DoorAccessFunctions.GetDoorListeners(info).Select(l => l.ID));
		}
	}
}
