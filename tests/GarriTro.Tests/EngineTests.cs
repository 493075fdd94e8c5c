/*
 * Runs one Portal against a PortalStubProcess and the test database and checks each engine path
 * through the output lines the stub prints and the rows left behind. EngineFixture writes the
 * Settings, starts the engine once for all EngineTests and waits for its hub connection; Dispose
 * stops it, then the stub, then the settings backup. The EngineTests share one engine and one data
 * folder, so each uses a new random name to keep its files and rows apart. EngineSettingsTests
 * start their own stub and engine with other settings.
 */
using Newtonsoft.Json;
using PRIRORIO.BradarenModels;
using PRIRORIO.Enums;
using PRIRORIO.Service.Code;
using PRIRORIO.Service.Models;
using PRIRORIO.Shared;
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace GarriTro.Tests
{
	/// <summary>
	/// The archiving engine (Portal) as frmDebug runs it, against the portal stand-in and MariaDB.
	/// </summary>
	public sealed class EngineFixture : IDisposable
	{
		public readonly SettingsBackup Backup = new SettingsBackup();
		public readonly PortalStubProcess Stub = new PortalStubProcess("utente", "segreto");
		public readonly string Scansione;
		/// <summary>
		/// Saved as the NET command line; the stylesheet test checks that NET's log holds exactly
		/// this argument line.
		/// </summary>
		public const string ComandoNetUse = "use X: /persistent:no";
		public readonly string NetLog = Path.Combine(TestSupport.TempDir(), "NET.log");
		internal readonly Portal Portal;

		public EngineFixture()
		{
			Scansione = TestSupport.TempDir() + @"\Xml4Pdf";
			Directory.CreateDirectory(Scansione);
			// The logon reply carries this zip, so it must exist before the engine logs on for the
			// stylesheet test to pass.
			TestSupport.Zip(Path.Combine(Stub.Data, "ZipXslFattura.zip"), "xsl/FoglioStile.xsl");
			// stubs/net/NET, on PATH through tests/run.sh, writes its arguments here.
			Environment.SetEnvironmentVariable("NET_LOG", NetLog);
			Scrivi(Stub.Host, "segreto", TestSupport.Connessione, Scansione, ComandoNetUse);
			Portal = new Portal();
			Portal.Start(null);
			// Construction fails if no hub connection appears within WaitFor's default wait, so no
			// test runs against an unconnected engine.
			Assert.True(Stub.WaitFor(l => l.StartsWith("HUB Connected")), "the engine did not connect");
		}

		public static void Scrivi(string Host, string Password, string Connessione, string Scansione, string ComandoNetUse = "")
		{
			new Settings
			{
				// The password is saved through Encryption.EncryptString, while the stub compares
				// what the engine sends with the plain text it was started with.
				Host = Host, User = "utente", Password = Encryption.EncryptString(Password), ConnessioneOracle = Connessione,
				DirectoryScansione = Scansione, ComandoNetUse = ComandoNetUse, TimerPollingWeb = 1500, TimerScansioneFile = 1000
			}.Save();
		}

		public void Dispose()
		{
			Portal.Stop();
			Stub.Dispose();
			Backup.Dispose();
		}
	}

	public class EngineTests : IClassFixture<EngineFixture>
	{
		readonly EngineFixture F;

		public EngineTests(EngineFixture Fixture) { F = Fixture; }

		static FPHEAD Head(string Key)
		{
			using (var db = TestSupport.Db()) return db.FPHEAD.FirstOrDefault(m => m.KEYHEAD == Key);
		}

		[Fact]
		public void PushedInvoice_IsArchivedThenUpdatedWhenPushedAgainWithAnotherId()
		{
			Assert.True(F.Portal.Signed);
			// A random suffix keeps the key unique; the stub uses the file name without extension
			// as Documento_key, which the engine stores in KEYHEAD.
			string key = "IT01234567890_" + Guid.NewGuid().ToString("N").Substring(0, 6);
			string file = Path.Combine(F.Stub.Data, key + ".xml");
			File.WriteAllText(file, TestSupport.Xml("fpr12.xml"));

			Assert.True(TestSupport.WaitUntil(() => Head(key) != null, 60));
			FPHEAD head = Head(key);
			// Aggiornato=False marks the first archiving of this key.
			Assert.True(F.Stub.WaitFor(l => l == $"ARCHIVIATO {head.IDPORTALEHEAD} Aggiornato=False"));
			using (var db = TestSupport.Db())
			{
				Assert.Equal(2, db.FPIIVA.Count(m => m.IDHEADIIVA == head.IDHEAD));
				Assert.Equal(2, db.FPSCAD.Count(m => m.IDHEADSCAD == head.IDHEAD));
				Assert.Equal(1, db.FPRITE.Count(m => m.IDHEADRITE == head.IDHEAD));
			}

			// The stub's id is a hash of file name and write-time ticks, so a new write time
			// pushes the same file again under a new Documento_id.
			File.SetLastWriteTime(file, DateTime.Now.AddMinutes(-5));
			Assert.True(TestSupport.WaitUntil(() => Head(key).IDPORTALEHEAD != head.IDPORTALEHEAD, 60));
			FPHEAD updated = Head(key);
			// The key is unchanged, so the existing row is updated in place: IDHEAD stays,
			// IDPORTALEHEAD and the PDF path take the new id, and the report now says
			// Aggiornato=True.
			Assert.Equal(head.IDHEAD, updated.IDHEAD);
			Assert.Equal($"/Pdf/{updated.IDPORTALEHEAD}.pdf", updated.PATHANDQUERYHEAD);
			Assert.True(F.Stub.WaitFor(l => l == $"ARCHIVIATO {updated.IDPORTALEHEAD} Aggiornato=True"));
		}

		[Fact]
		public void FlaggedHeader_IsSentAndItsFlagCleared()
		{
			// The header is written straight to the database with the BRADAREN_Contabilizzata
			// state, the registration fields and AGGIORNAMENTOHEAD left at the mapped 1, so the
			// engine must find it, send it and clear the flag to 0.
			var doc = TestSupport.Documento(TestSupport.Xml("fpr12.xml"));
			using (var db = TestSupport.Db())
			{
				FPHEAD head = FPHEAD.ToEntity(db, doc);
				head.enmStatoBradaren = enmStatoDocumentoPassivoBradaren.BRADAREN_Contabilizzata;
				head.ESERCIZIOREGHEAD = "2026";
				head.REPARTOCGHEAD = "E";
				head.NUMEROREGCGHEAD = "15";
				db.FPHEAD.Add(head);
				db.SaveChanges();
			}
			// The stub prints the id, the state name and RiferimentoRegistrazione, here the three
			// registration fields separated by spaces.
			Assert.True(F.Stub.WaitFor(l => l == $"AGGIORNAMENTO {doc.Documento_id} BRADAREN_Contabilizzata 2026 E 15"));
			string id = doc.Documento_id.ToString();
			Assert.True(TestSupport.WaitUntil(() => { using (var db = TestSupport.Db()) return db.FPHEAD.Single(m => m.IDHEAD == id).AGGIORNAMENTOHEAD == 0; }, 20));
		}

		[Fact]
		public void PushedActiveStatus_UpdatesItsArknfdRow()
		{
			// A fresh ARKNFD row is made first so the pushed status has a row to update; the stub
			// pushes the .json file until the engine reports it updated, and SDI_DecorrenzaTermini
			// must end up stored as 107.
			string nome = TestSupport.NuovoArknfd();
			File.WriteAllText(Path.Combine(F.Stub.Data, nome + ".json"), JsonConvert.SerializeObject(new SdiDocumentoAttivo
			{
				NomeFile = nome, enmStatoTrasmissione = enmStatoTrasmissioneDocumentoAttivo.SDI_DecorrenzaTermini, PublicPdfLink = F.Stub.Host + "/Pdf/" + nome
			}));
			Assert.True(F.Stub.WaitFor(l => l == "ATTIVO AGGIORNATO " + nome, 60));
			using (var db = TestSupport.Db())
			{
				Assert.Equal(107, db.ARKNFD.Single(m => m.NOMEFILENFD == nome).STATOTRASMISSIONENFD);
			}
		}

		[Fact]
		public void XmlInTheScanFolder_IsUploaded()
		{
			// The file must reach the upload folder under its own name with its content intact,
			// and be gone from the scan folder afterwards.
			string nome = Guid.NewGuid().ToString("N") + ".xml";
			File.WriteAllText(Path.Combine(F.Scansione, nome), "<fattura/>");
			Assert.True(F.Stub.WaitFor(l => l.StartsWith("UPLOAD " + nome)));
			Assert.Equal("<fattura/>", File.ReadAllText(Path.Combine(F.Stub.Data, "upload", nome)));
			Assert.False(File.Exists(Path.Combine(F.Scansione, nome)));
		}

		[Fact]
		public void PushedZip_IsUnpackedIntoTheScanFolderParent()
		{
			string nome = Guid.NewGuid().ToString("N");
			string zip = Path.Combine(TestSupport.TempDir(), nome + ".zip");
			TestSupport.Zip(zip, "xsl/" + nome + ".xsl");
			File.Move(zip, Path.Combine(F.Stub.Data, nome + ".zip"));
			// Scansione ends in \Xml4Pdf, so removing it gives the parent folder; the xsl/ folder
			// inside the zip is not recreated there.
			string parent = F.Scansione.Replace(@"\Xml4Pdf", "");
			Assert.True(TestSupport.WaitUntil(() => File.Exists(Path.Combine(parent, nome + ".xsl")), 30));
		}

		[Fact]
		public void LogonStylesheets_AreUnpackedIntoTheScanFolderParentAfterNetRunsWithItsArguments()
		{
			string parent = F.Scansione.Replace(@"\Xml4Pdf", "");
			Assert.True(TestSupport.WaitUntil(() => File.Exists(Path.Combine(parent, "FoglioStile.xsl")), 20));
			// The log must consist of that single line.
			Assert.Equal(new[] { EngineFixture.ComandoNetUse }, File.ReadAllLines(F.NetLog));
		}

		[Fact]
		public void AfterPause_NeitherSyncAsksThePortal()
		{
			// The 2-second wait lets a request already under way reach the stub; after that the
			// request count must not change for 8 seconds.
			F.Portal.Pause();
			try
			{
				Thread.Sleep(2000);
				int richieste = F.Stub.Output.Count(l => l.Contains("/Pis/Richiesta"));
				Thread.Sleep(8000);
				Assert.Equal(richieste, F.Stub.Output.Count(l => l.Contains("/Pis/Richiesta")));
			}
			finally
			{
				F.Portal.Continue();
			}
			// After Continue, a new RichiestaDocumentiPassivi must appear within 20 seconds.
			int dopo = F.Stub.Output.Count(l => l.Contains("/Pis/RichiestaDocumentiPassivi"));
			Assert.True(TestSupport.WaitUntil(() => F.Stub.Output.Count(l => l.Contains("/Pis/RichiestaDocumentiPassivi")) > dopo, 20));
		}
	}

	public class EngineSettingsTests
	{
		[Fact]
		public void WithoutConnectionString_PushedInvoiceIsOnlyReportedArchived()
		{
			using (new SettingsBackup())
			using (var stub = new PortalStubProcess("utente", "segreto"))
			{
				// Without a connection string the engine still reports the document archived with
				// Aggiornato=False, but writes no FPHEAD row.
				string key = "IT01234567890_" + Guid.NewGuid().ToString("N").Substring(0, 6);
				File.WriteAllText(Path.Combine(stub.Data, key + ".xml"), TestSupport.Xml("fpr12.xml"));
				EngineFixture.Scrivi(stub.Host, "segreto", "", TestSupport.TempDir());
				var portal = new Portal();
				portal.Start(null);
				try
				{
					Assert.True(stub.WaitFor(l => l.StartsWith("ARCHIVIATO ") && l.EndsWith("Aggiornato=False"), 60));
					using (var db = TestSupport.Db()) Assert.False(db.FPHEAD.Any(m => m.KEYHEAD == key));
				}
				finally { portal.Stop(); }
			}
		}

		[Fact]
		public void WrongPassword_LeavesTheEngineUnsigned()
		{
			using (new SettingsBackup())
			using (var stub = new PortalStubProcess("utente", "segreto"))
			{
				// With a wrong password Logon fails, the engine stays unsigned, and there is no
				// hub connection and no /Pis/ call.
				EngineFixture.Scrivi(stub.Host, "sbagliata", TestSupport.Connessione, TestSupport.TempDir());
				var portal = new Portal();
				portal.Start(null);
				try
				{
					Assert.True(stub.WaitFor(l => l.Contains("/LoginService/Logon"), 30));
					// The version is sent in the query string of a POST, while the stub reads the
					// credentials from the form body.
					Assert.StartsWith("POST /LoginService/Logon?Version=", stub.Output.First(l => l.Contains("/LoginService/Logon")));
					// The pause gives a late hub connection or /Pis/ request time to appear before
					// the negative checks.
					Thread.Sleep(2000);
					Assert.False(portal.Signed);
					Assert.DoesNotContain(stub.Output, l => l.StartsWith("HUB Connected") || l.Contains("/Pis/"));
				}
				finally { portal.Stop(); }
			}
		}
	}
}
