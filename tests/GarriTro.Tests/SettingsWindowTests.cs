/*
 * Opens frmSettings inside the test process and works it as a user would. Fields are filled and
 * buttons clicked through private members reached by reflection, and a timer reads and closes each
 * message box that a click opens. The settings file is kept aside with SettingsBackup, and a
 * PortalStub process checks the login. The tests therefore see both what the window saves and what
 * it sends to the portal.
 */
using PRIRORIO.Service;
using PRIRORIO.Service.Code;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace GarriTro.Tests
{
	/// <summary>
	/// frmSettings as GarriTro.exe /config shows it, clicked through its own buttons.
	/// </summary>
	public class SettingsWindowTests
	{
		/// <summary>
		/// Reads a private instance field of frmSettings by name and casts it; a wrong name makes
		/// GetField return null and the call throw.
		/// </summary>
		static T Controllo<T>(frmSettings Form, string Nome) => (T)typeof(frmSettings).GetField(Nome, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);

		/// <summary>
		/// Runs Test on a shown frmSettings, then closes it and lets its window leave the display.
		/// </summary>
		static void ConFinestra(Action<frmSettings> Test)
		{
			var form = new frmSettings();
			form.Show();
			// DoEvents lets the window handle its pending messages before the test touches its
			// controls.
			Application.DoEvents();
			try { Test(form); }
			finally
			{
				form.Dispose();
				Application.DoEvents();
			}
		}

		/// <summary>
		/// Clicks the button and gives the text of the message box that it shows (closed here), or null.
		/// </summary>
		static string Clicca(frmSettings Form, string Pulsante)
		{
			string testo = null;
			// PerformClick blocks while a modal message box is open. A WinForms timer ticking on
			// the same message loop finds the box, reads its text and closes it, which lets the
			// click return.
			var timer = new Timer { Interval = 200 };
			timer.Tick += (s, e) =>
			{
				// The box is found by the type name MessageBoxForm and its text read from the
				// private field msgbox_text, both internal names of the message box in use.
				Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
				if (box == null) return;
				timer.Stop();
				testo = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
				box.Close();
			};
			timer.Start();
			Controllo<Button>(Form, Pulsante).PerformClick();
			// If no box opened, the timer is stopped here and null is returned.
			timer.Stop();
			return testo;
		}

		static void Login(frmSettings Form, string Host, string Password)
		{
			Controllo<TextBox>(Form, "txtHost").Text = Host;
			Controllo<TextBox>(Form, "txtUsername").Text = "utente";
			Controllo<TextBox>(Form, "txtPassword").Text = Password;
		}

		static bool BradarenVisibile(frmSettings Form) => Controllo<TabControl>(Form, "tabControl").SelectedTab == Controllo<TabPage>(Form, "tabBradaren");

		[Fact]
		public void Login_IsVerifiedOnThePortalBeforeItIsSavedAndTheBradarenTabShown()
		{
			using (new SettingsBackup())
			using (var stub = new PortalStubProcess("utente", "segreto"))
			{
				// Deleting the file first means that a file appearing later can only come from a
				// login that passed.
				File.Delete(Settings.FileName);
				ConFinestra(form =>
				{
					Login(form, stub.Host, "sbagliata");
					// A wrong password must show the error text, write no settings file and leave
					// the Bradaren tab unselected.
					Assert.Equal("Nome utente e/o password errati", Clicca(form, "btnLoadConfig"));
					Assert.False(File.Exists(Settings.FileName));
					Assert.False(BradarenVisibile(form));

					Login(form, stub.Host, "segreto");
					Assert.Null(Clicca(form, "btnLoadConfig"));
					var letti = new Settings();
					Assert.Equal(stub.Host, letti.Host);
					Assert.Equal("utente", letti.User);
					Assert.DoesNotContain("segreto", File.ReadAllText(Settings.FileName));
					Assert.Equal("segreto", Encryption.DecryptString(letti.Password));
					Assert.True(BradarenVisibile(form));
					// The wrong and the right attempt must each have sent one verify request to
					// the portal.
					Assert.Equal(2, stub.Output.Count(l => l.StartsWith("POST /LoginService/Verify Username=")));
				});
			}
		}

		[Fact]
		public void BradarenTab_SavesItsValuesAndVerificaCountsTheRowsStillToProcess()
		{
			using (new SettingsBackup())
			using (var stub = new PortalStubProcess("utente", "segreto"))
			ConFinestra(form =>
			{
				Login(form, stub.Host, "segreto");
				Clicca(form, "btnLoadConfig");
				Controllo<TextBox>(form, "txtConnessioneOracle").Text = TestSupport.Connessione;
				// The folder text mixes a slash and a backslash and is expected back unchanged.
				Controllo<TextBox>(form, "txtDirectoryScansione").Text = @"/srv/bradaren\Xml4Pdf";
				Controllo<TextBox>(form, "txtComandoNetUse").Text = "use X: /persistent:no";
				Assert.Equal("Fatto", Clicca(form, "btnSaveConfig"));
				var letti = new Settings();
				Assert.Equal(TestSupport.Connessione, letti.ConnessioneOracle);
				Assert.Equal(@"/srv/bradaren\Xml4Pdf", letti.DirectoryScansione);
				Assert.Equal("use X: /persistent:no", letti.ComandoNetUse);

				string prima = Clicca(form, "btnTestOracle");
				Assert.StartsWith("Numero record da elaborare: ", prima);
				TestSupport.NuovoArknfd();
				TestSupport.NuovoArknfd(9);
				// Of the two new rows only the one with state 0 counts as still to process, so the
				// count grows by one: a first reading of 4 must become 5.
				int attesi = int.Parse(prima.Substring(prima.IndexOf(':') + 1)) + 1;
				Assert.Equal("Numero record da elaborare: " + attesi, Clicca(form, "btnTestOracle"));

				// A connection string naming a port with nothing listening must give an error
				// message instead of a count.
				Controllo<TextBox>(form, "txtConnessioneOracle").Text = "server=127.0.0.1;port=1;database=bradaren;uid=bradaren;pwd=bradaren";
				Assert.DoesNotContain("Numero record", Clicca(form, "btnTestOracle"));
			});
		}
	}
}
