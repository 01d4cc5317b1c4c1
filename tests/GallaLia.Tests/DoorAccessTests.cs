using System;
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
	}
}
