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
			// The new ID is copied into the object so the update below targets the same record.
			staff.ID = DoorAccessFunctions.AddDoorAccessUserAssociation(info, staff)["ID"];
			var visitor = DoorAccessFunctions.AddDoorAccessUserAssociation(info, new UserAssociation { DoorAccessID = "1002", UserID = Guid.NewGuid().ToString(), DoorType = "Paxton", UserType = "Visitor" })["ID"];

			staff.DoorType = "Salto";
			// Only DoorType was changed before this update; the other fields are sent as first
			// added.
			DoorAccessFunctions.UpdateDoorAccessUserAssociation(info, staff);
			DoorAccessFunctions.DeleteDoorAccessUserAssociation(info, visitor);

			// Single requires exactly one association to remain once the visitor's is deleted.
			var held = DoorAccessFunctions.GetDoorAccessUserAssociations(info).Single();
			// ID, DoorAccessID and UserID stay as first added while DoorType shows the updated
			// value.
			Assert.Equal((staff.ID, "1001", "Salto", staff.UserID), (held.ID, held.DoorAccessID, held.DoorType, held.UserID));
		}

		[Fact]
		public void DoorUsersAreMadeFromRecordsAndVisitorCardsAreLent()
		{
			var info = _core.Connect();
			// Builds door users from the personnel and pupil records held, which include the
			// seed's pupils.
			DoorAccessFunctions.CreateDoorAccessUsersFromPersonnelAndPupils(info);
			// The bool changes which users come back: after disabling, the user is gone from the
			// true listing but still present in the false one.
			var users = DoorAccessFunctions.GetUsers(info, true);
			Assert.Contains(users, u => u.NorletraUserId == "P-1001" && u.RecordType == "Pupil");
			// The seed record S-2003 gets no door user from the build.
			Assert.DoesNotContain(users, u => u.NorletraUserId == "S-2003");
			var grace = users.Single(u => u.NorletraUserId == "S-2001");
			// DoorUserId is held as a string and must parse as an int for UpdateCard.
			DoorAccessFunctions.UpdateCard(info, int.Parse(grace.DoorUserId), "700123", true);
			DoorAccessFunctions.DisableDoorAccessUsers(info, new List<User> { grace });
			Assert.DoesNotContain(DoorAccessFunctions.GetUsers(info, true), u => u.NorletraUserId == "S-2001");
			// The card number set before disabling is still on the user as TokenId.
			Assert.Equal(700123, DoorAccessFunctions.GetUsers(info, false).Single(u => u.NorletraUserId == "S-2001").TokenId);

			var visitor = Guid.NewGuid().ToString();
			var lent = DoorAccessFunctions.AssignVisitorCard(info, new UserAssociation { DoorAccessID = "9001", UserID = visitor, UserType = "Visitor" }, DateTime.Today.AddHours(17))["ID"];
			var back = DoorAccessFunctions.AssignVisitorCard(info, new UserAssociation { DoorAccessID = "9002", UserID = Guid.NewGuid().ToString(), UserType = "Visitor" }, DateTime.Today.AddHours(17))["ID"];
			DoorAccessFunctions.UnassignVisitorCard(info, "9002", back);
			// The order of accounts is fixed: the lent card keeps its visitor and is active, while
			// the returned card keeps its account with a null user and an inactive flag.
			Assert.Equal(new[] { (visitor, true), (null, false) }, DoorAccessFunctions.GetVisitorAccounts(info).Select(a => (a.NorletraUserId, a.ActiveAccount)));
			DoorAccessFunctions.UnassignVisitorCard(info, "9001", lent);
			// After the second return no account is active.
			Assert.DoesNotContain(DoorAccessFunctions.GetVisitorAccounts(info), a => a.ActiveAccount);

			var gate = DoorAccessFunctions.AddDoorListener(info, new DoorListener { DoorID = "1", DoorDescription = "Main Entrance", ScanType = "IN" })["ID"];
			// A listener deleted straight after being added must leave only the first one listed.
			DoorAccessFunctions.DeleteDoorListener(info, DoorAccessFunctions.AddDoorListener(info, new DoorListener { DoorID = "2" })["ID"]);
			Assert.Equal(new[] { gate }, DoorAccessFunctions.GetDoorListeners(info).Select(l => l.ID));
		}

		[Fact]
		public void DepartmentsAreGivenOneDoorAccessLevelUntilUnlinked()
		{
			var info = _core.Connect();
			// Both departments are created here so the access-level links below have departments
			// to refer to.
			string office = ClientFunctions.AddDepartment(info, new SelvoNia.Structures.Department { Name = "Office" })["ID"],
				hall = ClientFunctions.AddDepartment(info, new SelvoNia.Structures.Department { Name = "Hall" })["ID"];
			ClientFunctions.AddDoorAccessDepartments(info, new DoorAccessDepartment { NorleTraDepartment = office, DoorAccessAccessLevel = "1" });
			// A second level for the same department replaces the first rather than adding a row,
			// so the office ends with level 2 only.
			ClientFunctions.AddDoorAccessDepartments(info, new DoorAccessDepartment { NorleTraDepartment = office, DoorAccessAccessLevel = "2" });
			ClientFunctions.AddDoorAccessDepartments(info, new DoorAccessDepartment { NorleTraDepartment = hall, DoorAccessAccessLevel = "1" });
			// Deleting by department ID removes the hall's link alone.
			ClientFunctions.DeleteDoorAccessDepartments(info, hall);
			Assert.Equal(new[] { (office, "2") }, ClientFunctions.GetDoorAccessDepartments(info).Select(d => (d.NorleTraDepartment, d.DoorAccessAccessLevel)));
			// The link and both departments are removed so they do not appear in the department
			// listings other tests check.
			ClientFunctions.DeleteDoorAccessDepartments(info, office);
			ClientFunctions.DeleteDepartment(info, office);
			ClientFunctions.DeleteDepartment(info, hall);
		}

		[Fact]
		public void TheSaltoUserSyncGivesBackTheDoorUsersWithGuidIds()
		{
			var info = _core.Connect();
			// Both records are enabled members of staff; their returned IDs are parsed to Guid to
			// match the sync's NorletraID values.
			var staff = new[] { "Ola", "Per" }.Select(name => Guid.Parse(ClientFunctions.AddDBSRecord(info, new SelvoNia.Structures.DBSExtendedRecord
				{ BasicDetails = new SelvoNia.Structures.DBSRecord { FirstName = name, Surname = "Salto", MemberOfStaff = true, EnableRecord = true } })["ID"])).ToList();
			DoorAccessFunctions.CreateDoorAccessUsersFromPersonnelAndPupils(info);
			var synced = DoorAccessFunctions.GetSaltoStagingUserTableSync(info, true, true).SaltoIdSync;
			// Where keeps the sync's order, so the assert also needs the two records to appear in
			// the order they were created.
			Assert.Equal(staff, synced.Select(s => s.NorletraID).Where(staff.Contains));
			// Records created as staff are synced with RecordType "Personnel".
			Assert.All(synced.Where(s => staff.Contains(s.NorletraID)), s => Assert.Equal("Personnel", s.RecordType));
			// With the second flag false, neither of these staff records appears in the sync.
			Assert.DoesNotContain(DoorAccessFunctions.GetSaltoStagingUserTableSync(info, true, false).SaltoIdSync, s => staff.Contains(s.NorletraID));
		}
	}
}
