using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace GarriTro.Tests
{
	public class ProgramsTests
	{
		static Process Run(string Exe, string Arguments, string DataHome)
		{
			var psi = new ProcessStartInfo("mono", $"\"{Path.Combine(TestSupport.Bin, Exe)}\" {Arguments}") { UseShellExecute = false };
			psi.EnvironmentVariables["XDG_DATA_HOME"] = DataHome;
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			return Process.Start(psi);
		}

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

			var p = Run("TelroDex.exe", $"\"{folder}\" \"{Path.Combine(folder, "manca")}\"", dataHome);
			Assert.True(p.WaitForExit(60000));

			Assert.Equal(0, p.ExitCode);
			Assert.False(File.Exists(vecchioXml));
			Assert.False(File.Exists(vecchioLog));
			Assert.True(File.Exists(giovaneXml));
			Assert.True(File.Exists(vecchioTxt));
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

			var p = Run("TelroDex.exe", "", dataHome);
			Assert.True(p.WaitForExit(60000));

			Assert.Empty(Directory.GetFiles(working));
		}

		[Fact]
		public void Configurazione_StartsGarriTroConfigBesideItself()
		{
			var p = Run("Configurazione.exe", "", TestSupport.TempDir());
			Assert.True(p.WaitForExit(30000));
			Process started = null;
			Assert.True(TestSupport.WaitUntil(() =>
			{
				started = Process.GetProcesses().FirstOrDefault(x => CommandLine(x).Contains("GarriTro.exe") && CommandLine(x).Contains("/config"));
				return started != null;
			}, 20));
			started.Kill();
		}

		static string CommandLine(Process P)
		{
			try { return File.ReadAllText($"/proc/{P.Id}/cmdline").Replace('\0', ' '); }
			catch { return ""; }
		}
	}
}
