// Stand-in for the outside HardwareFingerprintGenerator library, which cannot be had here: a
// small working replacement written from its caller (PeltaRix:
// HardwareFingerprintGenerator.HardwareFingerprintGenerator.GetSafeIdentifierCpuBiosMbu()).
// Mono has no WMI, so the identifier is read from this machine's id file (/etc/machine-id, or
// D-Bus's copy), falling back to the machine name, and given out as a SHA-256 hex digest.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace HardwareFingerprintGenerator
{
	public static class HardwareFingerprintGenerator
	{
		private static readonly string[] MachineIdFiles = { "/etc/machine-id", "/var/lib/dbus/machine-id" };

		public static string GetSafeIdentifierCpuBiosMbu()
		{
			string id = null;
			foreach (var file in MachineIdFiles)
			{
				if (File.Exists(file))
				{
					id = File.ReadAllText(file).Trim();
					if (id.Length > 0)
						break;
				}
			}
			if (string.IsNullOrEmpty(id))
				id = Environment.MachineName;

			using (var sha = SHA256.Create())
			{
				var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(id));
				return BitConverter.ToString(hash).Replace("-", string.Empty);
			}
		}
	}
}
