/*
 * Shared helpers for the test classes. They give the paths to the built programs and to the
 * PortalStub executable, worked out from the test assembly's folder, and a database context on one
 * fixed connection string. They also make sample documents and ARKNFD rows named from fresh GUIDs,
 * so runs do not clash, and a polling wait for conditions met by other processes. The assembly
 * attribute turns off parallel runs, since the tests share the settings file, the display and the
 * database. PortalStubProcess and SettingsBackup are undone by using blocks.
 */
using PRIRORIO.BradarenModels;
using PRIRORIO.Shared;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GarriTro.Tests
{
	static class TestSupport
	{
		public const string Connessione = "server=127.0.0.1;port=3306;database=bradaren;uid=bradaren;pwd=bradaren";
		public static readonly string TestBin = AppDomain.CurrentDomain.BaseDirectory;
		/// <summary>
		/// Three folders up from the test output folder, then bin; the programs and the libraries
		/// they load are looked up there.
		/// </summary>
		public static readonly string Bin = Path.GetFullPath(Path.Combine(TestBin, "..", "..", "..", "bin"));
		public static readonly string PortalStubExe = Path.GetFullPath(Path.Combine(TestBin, "..", "..", "..", "stubs", "portal", "bin", "PortalStub.exe"));

		public static OracleBradarenEntities Db() => new OracleBradarenEntities(Connessione);

		public static string Xml(string Name) => File.ReadAllText(Path.Combine(TestBin, "Data", Name));

		public static DocumentoPassivo Documento(string Xml)
		{
			// One new GUID gives each document its id, its key and a file name built from the
			// first five hex digits, so documents from repeated runs do not collide in the
			// database.
			Guid id = Guid.NewGuid();
			return new DocumentoPassivo
			{
				Documento_id = id,
				Documento_key = "K" + id.ToString("N"),
				NomeFile = "IT01234567890_" + id.ToString("N").Substring(0, 5) + ".xml",
				Xml = Xml,
				Data_Ricezione_Intermediario = new DateTime(2026, 12, 1),
				Identificativo_SDI = 123456789,
				PublicPdfLink = "https://portale.example:8443/Pdf/Get?id=" + id
			};
		}

		/// <summary>
		/// Adds an ARKNFD row (still to process unless Stato is 9) under a new file name, and gives the name.
		/// </summary>
		public static string NuovoArknfd(int Stato = 0)
		{
			// Eight hex digits of a fresh GUID keep the file name apart from those of earlier
			// runs.
			string nome = "IT01234567890_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".xml";
			using (var db = Db())
			{
				db.ARKNFD.Add(new ARKNFD { NOMEFILENFD = nome, STATOINTERMEDIARIONFD = "rice", STATOELABORAZIONENFD = Stato });
				db.SaveChanges();
			}
			return nome;
		}

		public static string TempDir()
		{
			// Each call makes a new folder under the system temp path, and nothing here removes
			// it.
			string dir = Path.Combine(Path.GetTempPath(), "garritro-tests", Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			return dir;
		}

		public static bool WaitUntil(Func<bool> Condition, int Seconds)
		{
			var sw = Stopwatch.StartNew();
			// The condition is polled every 250 ms until Seconds have passed. An exception counts
			// as not yet, so a condition may read files or processes that do not exist yet.
			while (sw.Elapsed.TotalSeconds < Seconds)
			{
				try { if (Condition()) return true; } catch { }
				Thread.Sleep(250);
			}
			return false;
		}

		/// <summary>
		/// Writes a zip holding one small file under the given entry name.
		/// </summary>
		public static void Zip(string Path, string Entry)
		{
			// The archive is created, not opened, so the file at Path must not already exist; the
			// single entry holds a short fixed text.
			using (var z = ZipFile.Open(Path, ZipArchiveMode.Create))
			using (var w = new StreamWriter(z.CreateEntry(Entry).Open()))
				w.Write("<xsl/>");
		}

		public static int FreePort()
		{
			// Port 0 makes the system pick a free loopback port, which is read and then released
			// for the caller.
			var l = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
			l.Start();
			int port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			return port;
		}

		/// <summary>
		/// Days from the fixed base day to the given day, so the base day gives 0 and the day after
		/// it gives 1.
		/// </summary>
		public static int JulianDate(int Year, int Month, int Day) => (new DateTime(Year, Month, Day) - new DateTime(1799, 12, 31)).Days;
	}

	/// <summary>
	/// The portal stand-in (stubs/portal) run as its own process, with its output kept.
	/// </summary>
	public sealed class PortalStubProcess : IDisposable
	{
		public readonly string Host;
		public readonly string Data = TestSupport.TempDir();
		readonly Process mProcess;
		readonly ConcurrentQueue<string> mOutput = new ConcurrentQueue<string>();

		public PortalStubProcess(string User, string Password, string MinVersion = "")
		{
			int port = TestSupport.FreePort();
			Host = "http://127.0.0.1:" + port;
			// Port, user, password, data folder and the optional minimum version are passed in
			// that order as the program's arguments.
			var psi = new ProcessStartInfo("mono", $"\"{TestSupport.PortalStubExe}\" {port} {User} {Password} \"{Data}\" {MinVersion}")
			{
				UseShellExecute = false,
				RedirectStandardOutput = true
			};
			// A fresh XDG_CONFIG_HOME keeps the program's configuration apart from the user's.
			psi.EnvironmentVariables["XDG_CONFIG_HOME"] = TestSupport.TempDir();
			mProcess = Process.Start(psi);
			mProcess.OutputDataReceived += (s, e) => { if (e.Data != null) mOutput.Enqueue(e.Data); };
			mProcess.BeginOutputReadLine();
			// The constructor returns only after the program prints its listening line, and fails
			// the test after 20 seconds otherwise.
			Assert.True(TestSupport.WaitUntil(() => Output.Any(l => l.StartsWith("PortalStub listening")), 20), "the portal stand-in did not start");
		}

		/// <summary>
		/// ToArray takes a snapshot, so callers can enumerate it while new lines keep arriving.
		/// </summary>
		public string[] Output => mOutput.ToArray();

		public bool WaitFor(Func<string, bool> Line, int Seconds = 40) => TestSupport.WaitUntil(() => Output.Any(Line), Seconds);

		public void Dispose()
		{
			// Errors such as an already exited process are ignored.
			try { mProcess.Kill(); } catch { }
		}
	}

	/// <summary>
	/// Keeps the user's settings file aside while a test writes its own.
	/// </summary>
	public sealed class SettingsBackup : IDisposable
	{
		readonly string mBackup;

		public SettingsBackup()
		{
			if (File.Exists(PRIRORIO.Service.Code.Settings.FileName))
			{
				mBackup = File.ReadAllText(PRIRORIO.Service.Code.Settings.FileName);
			}
		}

		public void Dispose()
		{
			// Null means there was no file before the test, so the file the test wrote is deleted.
			if (mBackup != null) File.WriteAllText(PRIRORIO.Service.Code.Settings.FileName, mBackup);
			else File.Delete(PRIRORIO.Service.Code.Settings.FileName);
		}
	}
}
