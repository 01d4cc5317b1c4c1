using System;
using System.Collections.Generic;
using System.Linq;
using GallaLia.Core;
using GallaLia.System;
using SelvoNia;
using SelvoNia.Structures;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class CoreTests
	{
		readonly CoreStandIn _core;
		public CoreTests(CoreStandIn core) => _core = core;

		[Fact]
		public void CoresRegisterLockTakeInstructionsAndBiometrics()
		{
			var info = _core.Connect();
			var gate = RegistrationFunctions.Register(info, "HW-C1", "Gate", "Main Reception");
			var hall = RegistrationFunctions.Register(info, "HW-C2", "Hall", "Sports Hall");
			Assert.True(LockingFunctions.LockCoresByID(info, new[] { gate.ID }));
			// Only the cores registered here have hardware IDs starting "HW-C"; ordering by name
			// fixes the order the next assert compares.
			var cores = RegistrationFunctions.GetAllRegisteredCores(info).Where(c => c.HardwareID.StartsWith("HW-C")).OrderBy(c => c.Name);
			// Each tuple is (Name, LocationName, Locked): only the gate was locked.
			Assert.Equal(new[] { ("Gate", "Main Reception", true), ("Hall", "Sports Hall", false) }, cores.Select(c => (c.Name, c.LocationName, c.Locked)));
			// CheckCore gives false for the locked gate and true for the unlocked hall.
			Assert.Equal((false, true), (ClientFunctions.CheckCore(info, gate.ID.ToString()), ClientFunctions.CheckCore(info, hall.ID.ToString())));
			// Pupils are locked on both cores and then unlocked on the hall alone; && skips the
			// second call when the first returns false.
			Assert.True(LockingFunctions.LockPupilsForCoresByID(info, new[] { gate.ID, hall.ID }) && LockingFunctions.UnlockPupilsForCoresByID(info, new[] { hall.ID }));
			Assert.True(LockingFunctions.LockPersonnelForCoresByID(info, new[] { hall.ID }) && LockingFunctions.EnablePupilsForSingleUseForCoresByID(info, new[] { gate.ID }));
			// Tuples are (PupilLocked, PersonnelLocked, PupilUnlockSingleUse): the gate keeps its
			// pupil lock and gains single use, and the hall has only the personnel lock.
			Assert.Equal(new[] { (true, false, true), (false, true, false) }, new[] { gate.ID, hall.ID }.Select(id => RegistrationFunctions.GetRegisteredCoreByID(info, id)).Select(c => (c.PupilLocked, c.PersonnelLocked, c.PupilUnlockSingleUse)));

			CoreInstructionFunctions.AddCoreInstruction(info, new CoreInstruction { CoreId = gate.ID, InstructionType = "Evacuate", EventId = "E-9" });
			CoreInstructionFunctions.AddCoreInstruction(info, new CoreInstruction { CoreId = gate.ID, InstructionType = "Restart" });
			// Instructions are returned only for their own core and in the order they were added,
			// so the hall's queue is empty.
			Assert.Equal(new[] { "Evacuate", "Restart" }, CoreInstructionFunctions.GetCoreInstructions(info, gate.ID).Select(i => i.InstructionType));
			Assert.Empty(CoreInstructionFunctions.GetCoreInstructions(info, hall.ID));

			Assert.True(BiometricFunctions.CoreRegistration(info, "HW-C2"));

			var datastore = NetworkFunctions.GetDatastoreAddress(info);
			Assert.Equal(new[] { _core.BaseUrl }, datastore["Urls"]);
			Assert.Equal(new[] { NetworkFunctions.GetExternalAddress(info) }, datastore["Addresses"]);
			// IsMasterMachine is true for the datastore's own address list and false for a list
			// holding only another name.
			Assert.True(RegistrationFunctions.IsMasterMachine(info, datastore["Addresses"]));
			Assert.False(RegistrationFunctions.IsMasterMachine(info, new List<string> { "hall-core" }));
		}

		[Fact]
		public void FaceDataIsListedFromItsDayOnceForEqualSamples()
		{
			var info = _core.Connect();
			ClientFunctions.AddFaceData(info, new FaceData { UserID = "S-2001", Data = "face-a", DateAdded = new DateTime(2029, 1, 1) });
			ClientFunctions.AddFaceData(info, new FaceData { UserID = "S-2002", Data = "face-b", DateAdded = new DateTime(2029, 6, 1) });
			ClientFunctions.AddFaceData(info, new FaceData { UserID = "S-2002", Data = "face-b", DateAdded = new DateTime(2029, 6, 2) });

			// The query date lies after the first sample and before the other two, so only S-2002
			// remains, and its two samples with equal data give one entry carrying the later
			// DateAdded.
			Assert.Equal(new[] { ("S-2002", new DateTime(2029, 6, 2)) }, ClientFunctions.GetAllFaceData(info, new DateTime(2029, 3, 1)).Select(f => (f.UserID, f.DateAdded)));
		}
	}
}
