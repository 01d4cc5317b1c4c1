using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace GallaLia.Tests
{
	/// <summary>Starts the NorletraCore stand-in (stubs/NorletraCore) on a free port for the tests, and stops it.</summary>
	public sealed class CoreStandIn : IDisposable
	{
		public const string Username = "feeder", Password = "feeder-core-pw", PartnerId = "site-3719";

		readonly Process _process;
		readonly string _folder;
		public string BaseUrl { get; }
		/// <summary>The stand-in's working directory, below which it writes backups.</summary>
		public string Folder => _folder;

		public CoreStandIn()
		{
			var root = AppDomain.CurrentDomain.BaseDirectory;
			// Walks up from the test output folder to the folder holding the solution file,
			// because the stub's binary and seed paths are built from there.
			while (!File.Exists(Path.Combine(root, "BackEnd.sln")))
				root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar));
			var stub = Path.Combine(root, "stubs", "NorletraCore");
			_folder = Path.Combine(Path.GetTempPath(), "core-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(_folder);
			// "--port 0" leaves the choice of a free port to the server, which reports the result
			// in its ready line.
			_process = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(stub, "bin", "Debug", "net48", "NorletraCore.exe")}\" --port 0 --seed \"{Path.Combine(stub, "seed.json")}\"")
			{
				WorkingDirectory = _folder,
				UseShellExecute = false,
				RedirectStandardOutput = true,
			});
			string line;
			// Blocks until a line containing " ready on " arrives; a null line means the process
			// closed its output first.
			while ((line = _process.StandardOutput.ReadLine()) != null && !line.Contains(" ready on ")) { }
			if (line == null)
				throw new InvalidOperationException("The NorletraCore stand-in did not start");
			// The base URL is the rest of the ready line from its first "http", trimmed.
			BaseUrl = line.Substring(line.IndexOf("http", StringComparison.Ordinal)).Trim();
			// Keeps draining standard output on a background thread so the child is not stalled by
			// a full pipe.
			new Thread(() => _process.StandardOutput.ReadToEnd()) { IsBackground = true }.Start();
		}

		/// <summary>Connection details as a caller of GallaLia fills them, with a fresh token.</summary>
		public NetworkInfo Connect()
		{
			var info = new NetworkInfo { baseUrl = BaseUrl, userName = Username, userPassword = Password, partnerId = PartnerId };
			// Each call fetches a new token, so every test begins with a freshly issued one.
			info.securityToken = ClientFunctions.GetSecurityToken(info);
			return info;
		}

		public void Dispose()
		{
			// Kill throws InvalidOperationException when the process has already exited; that case
			// is ignored so the folder is still deleted.
			try { _process.Kill(); } catch (InvalidOperationException) { }
			_process.Dispose();
			Directory.Delete(_folder, true);
		}
	}

	[CollectionDefinition("Core")]
	public class CoreCollection : ICollectionFixture<CoreStandIn> { }
}
