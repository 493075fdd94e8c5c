/*
 * Starts the built programs of bin under mono as separate processes and checks their effects from
 * outside. These effects are files moved or left in folders, windows that appear on the X display,
 * command lines read from /proc, and lines written to standard output or received by the
 * PortalStub program. Each run gets a temporary XDG_DATA_HOME folder, and each check waits through
 * TestSupport.WaitUntil. Tests that leave a program running kill it in a finally block through
 * Stop. That way the next window count starts without leftovers.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace GarriTro.Tests
{
	public class ProgramsTests
	{
		/// <summary>
		/// Title prefix matched in the xwininfo tree to count the settings windows opened by
		/// GarriTro /config.
		/// </summary>
		const string SettingsTitle = "GarriTro - Configurazione";

		/// <summary>
		/// Starts a program of bin/ as README does (MONO_PATH is what a GarriTro.exe started by
		/// Configurazione needs); with Output, its output lines are kept there.
		/// </summary>
		static Process Run(string Exe, string Arguments, string DataHome, ConcurrentQueue<string> Output = null)
		{
			// The program path is quoted so a path with spaces stays one argument. Standard output
			// is redirected only when a queue is given, since BeginOutputReadLine needs it
			// redirected.
			var psi = new ProcessStartInfo("mono", $"\"{Path.Combine(TestSupport.Bin, Exe)}\" {Arguments}") { UseShellExecute = false, RedirectStandardOutput = Output != null };
			psi.EnvironmentVariables["XDG_DATA_HOME"] = DataHome;
			// MONO_IOMAP set to all asks Mono to map backslashes and letter case in the file paths
			// the programs use.
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			psi.EnvironmentVariables["MONO_PATH"] = TestSupport.Bin;
			Process p = Process.Start(psi);
			if (Output != null)
			{
				// Null data marks the end of the stream, so it is not queued.
				p.OutputDataReceived += (s, e) => { if (e.Data != null) Output.Enqueue(e.Data); };
				p.BeginOutputReadLine();
			}
			return p;
		}

		/// <summary>
		/// How many windows whose title starts with Title are on the display.
		/// </summary>
		static int Windows(string Title)
		{
			var p = Process.Start(new ProcessStartInfo("xwininfo", "-root -tree") { UseShellExecute = false, RedirectStandardOutput = true });
			// xwininfo prints each window title in double quotes, so a line containing a quote
			// followed by Title is a window whose title starts with Title.
			string[] tree = p.StandardOutput.ReadToEnd().Split('\n');
			p.WaitForExit();
			return tree.Count(l => l.Contains("\"" + Title));
		}

		/// <summary>
		/// Waits until one more window with that title than Before is on the display.
		/// </summary>
		static bool NewWindow(string Title, int Before) => TestSupport.WaitUntil(() => Windows(Title) > Before, 30);

		/// <summary>
		/// Writes a file whose content is its own name and sets both its creation and last-write
		/// times DaysOld days back, so the age-based checks can tell old files from recent ones.
		/// </summary>
		static string Create(string Folder, string Name, int DaysOld)
		{
			string path = Path.Combine(Folder, Name);
			File.WriteAllText(path, Name);
			DateTime when = DateTime.Now.AddDays(-DaysOld);
			File.SetCreationTime(path, when);
			File.SetLastWriteTime(path, when);
			return path;
		}

		[Fact]
		public void TelroDex_MovesOldXmlAndLogFilesAndEmptiesItsFolder()
		{
			string dataHome = TestSupport.TempDir();
			string folder = TestSupport.TempDir();
			string vecchioXml = Create(folder, "vecchio.xml", 400);
			string vecchioLog = Create(folder, "vecchio.log", 400);
			string giovaneXml = Create(folder, "giovane.xml", 10);
			string vecchioTxt = Create(folder, "vecchio.txt", 400);

			// The second folder argument does not exist, yet exit code 0 is still expected, so a
			// missing folder must not make TelroDex fail.
			var p = Run("TelroDex.exe", $"\"{folder}\" \"{Path.Combine(folder, "manca")}\"", dataHome);
			Assert.True(p.WaitForExit(60000));

			Assert.Equal(0, p.ExitCode);
			// Of the files 400 days old only the .xml and .log ones go, while the 10-day-old .xml
			// and the old .txt stay, so both age and extension decide.
			Assert.False(File.Exists(vecchioXml));
			Assert.False(File.Exists(vecchioLog));
			Assert.True(File.Exists(giovaneXml));
			Assert.True(File.Exists(vecchioTxt));
			// The working folder lives under XDG_DATA_HOME and must still exist afterwards, but
			// empty.
			string working = Path.Combine(dataHome, "TelroDex");
			Assert.True(Directory.Exists(working));
			Assert.Empty(Directory.GetFiles(working));
		}

		[Fact]
		public void TelroDex_WithNoFolderOnlyEmptiesItsWorkingFolder()
		{
			string dataHome = TestSupport.TempDir();
			string working = Path.Combine(dataHome, "TelroDex");
			Directory.CreateDirectory(working);
			File.WriteAllText(Path.Combine(working, "rimasto.xml"), "x");

			// With no arguments no folder is scanned, yet the leftover file in the working folder
			// is still removed.
			var p = Run("TelroDex.exe", "", dataHome);
			Assert.True(p.WaitForExit(60000));

			Assert.Empty(Directory.GetFiles(working));
		}

		[Fact]
		public void Configurazione_StartsGarriTroConfigBesideItself()
		{
			// Expected command line, joined with a backslash, as it appears in /proc for the
			// GarriTro process that Configurazione starts.
			string launched = TestSupport.Bin + "\\GarriTro.exe /config";
			// Ids of matching processes already running are recorded, so only the one started by
			// this test is picked and later stopped.
			var before = Process.GetProcesses().Where(x => CommandLine(x).Contains(launched)).Select(x => x.Id).ToList();
			int windows = Windows(SettingsTitle);
			var p = Run("Configurazione.exe", "", TestSupport.TempDir());
			// Configurazione must exit on its own, so the process it started is searched for only
			// afterwards.
			Assert.True(p.WaitForExit(30000));
			Process started = null;
			Assert.True(TestSupport.WaitUntil(() => (started = Process.GetProcesses().FirstOrDefault(x => CommandLine(x).Contains(launched) && !before.Contains(x.Id))) != null, 20));
			try
			{
				Assert.True(NewWindow(SettingsTitle, windows), "the settings window did not open");
				// After the window opens the test waits three seconds and reads the command line
				// again; a process that quit in between has an empty one and fails the check.
				Thread.Sleep(3000);
				Assert.Contains(launched, CommandLine(started));
			}
			finally { Stop(started); }
		}

		[Fact]
		public void SecondGarriTroStart_EndsAndTheFirstIsToldAndStaysUp()
		{
			int windows = Windows(SettingsTitle);
			var output = new ConcurrentQueue<string>();
			var first = Run("GarriTro.exe", "/config", TestSupport.TempDir(), output);
			Process second = null;
			try
			{
				Assert.True(NewWindow(SettingsTitle, windows));
				second = Run("GarriTro.exe", "/config", TestSupport.TempDir());
				Assert.True(second.WaitForExit(30000));
				// The first instance, whose output is queued, must write a line ending in GarriTro
				// OnStartupNextInstance while the second start exits and the first keeps running.
				Assert.True(TestSupport.WaitUntil(() => output.Any(l => l.EndsWith("GarriTro OnStartupNextInstance")), 10));
				Assert.False(first.HasExited);
			}
			finally
			{
				Stop(first);
				if (second != null) Stop(second);
			}
		}

		[Fact]
		public void PRIRORIOAttach_OpensItsWindowSignsInAndConnectsToTheHub()
		{
			using (new SettingsBackup())
			using (var stub = new PortalStubProcess("utente", "segreto"))
			{
				// The call runs inside SettingsBackup, so whatever settings file it leaves is
				// replaced by the saved one when the block ends.
				EngineFixture.Scrivi(stub.Host, "segreto", "", TestSupport.TempDir());
				int windows = Windows("PRIRORIOAttach - Debug");
				var p = Run("PRIRORIOAttach.exe", "", TestSupport.TempDir());
				try
				{
					Assert.True(NewWindow("PRIRORIOAttach - Debug", windows));
					// The sign-in shows as a LoginService/Logon request in the PortalStub output
					// and the connection as a line starting with HUB Connected; WaitFor allows 40
					// seconds for each.
					Assert.True(stub.WaitFor(l => l.Contains("/LoginService/Logon")));
					Assert.True(stub.WaitFor(l => l.StartsWith("HUB Connected")));
				}
				finally { Stop(p); }
			}
		}

		/// <summary>
		/// Kills a process that the test started and waits until it is gone, window and all.
		/// </summary>
		static void Stop(Process P)
		{
			// Kill throws on a process that has already exited, so errors are ignored. Waiting
			// until the /proc command line reads empty makes sure the process is gone before
			// another test counts windows.
			try { P.Kill(); } catch { }
			TestSupport.WaitUntil(() => CommandLine(P) == "", 10);
		}

		static string CommandLine(Process P)
		{
			// /proc cmdline separates arguments with NUL characters, which become spaces here. A
			// process that is gone makes the read fail, and the method then gives an empty string.
			try { return File.ReadAllText($"/proc/{P.Id}/cmdline").Replace('\0', ' '); }
			catch { return ""; }
		}
	}
}
