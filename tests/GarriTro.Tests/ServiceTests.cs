/*
 * Drives the service classes against local resources. Settings is tested against the real settings
 * file, kept aside by SettingsBackup. UploadDocuments and the two sync classes run against
 * Ascoltatore, an HttpListener on a free loopback port. It records each request's path and body
 * and answers with a JsonReturn. The sync tests also read and write the bradaren database through
 * TestSupport.Db, so that database must be reachable with TestSupport.Connessione. Each test stops
 * the class it started before checking the results.
 */
using Newtonsoft.Json;
using PRIRORIO.BradarenModels;
using PRIRORIO.Enums;
using PRIRORIO.Service.Code;
using PRIRORIO.Service.Models;
using PRIRORIO.Shared;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Xunit;

namespace GarriTro.Tests
{
	public class ServiceTests
	{
		[Fact]
		public void Settings_AreSavedAndLoadedWithThePasswordEncryptedOnDisk()
		{
			using (new SettingsBackup())
			{
				// The password is put into the object already encrypted. Save must not write the
				// plain text, and a fresh Settings reads the saved file back when constructed.
				var s = new Settings { Host = "http://127.0.0.1:1", User = "utente", Password = Encryption.EncryptString("segreto"), ConnessioneOracle = TestSupport.Connessione, TimerPollingWeb = 1234 };
				s.Save();

				Assert.DoesNotContain("segreto", File.ReadAllText(Settings.FileName));
				var letti = new Settings();
				Assert.Equal("http://127.0.0.1:1", letti.Host);
				Assert.Equal(1234, letti.TimerPollingWeb);
				Assert.Equal("segreto", Encryption.DecryptString(letti.Password));
				// PasswordBase64 gives the decrypted password as Base64 of its UTF-8 bytes, not
				// the stored encrypted form.
				Assert.Equal(Convert.ToBase64String(Encoding.UTF8.GetBytes("segreto")), letti.PasswordBase64());
				// OracleActive is expected true once a connection string is set.
				Assert.True(letti.OracleActive());
				// Decrypting text that was never encrypted gives an empty string rather than
				// throwing.
				Assert.Equal("", Encryption.DecryptString("not encrypted"));
			}
		}

		/// <summary>
		/// A local listener in place of the portal: answers each post with Success and keeps the bodies.
		/// </summary>
		sealed class Ascoltatore : IDisposable
		{
			/// <summary>
			/// Fixed at construction from a free port, which FreePort has released so the listener
			/// can claim it.
			/// </summary>
			public readonly string Host = "http://127.0.0.1:" + TestSupport.FreePort();
			public readonly ConcurrentQueue<string> Bodies = new ConcurrentQueue<string>();
			/// <summary>
			/// Set to false to make every answer a failure carrying the message rifiutato.
			/// </summary>
			public bool Success = true;
			readonly HttpListener mListener = new HttpListener();

			public Ascoltatore()
			{
				mListener.Prefixes.Add(Host + "/");
				mListener.Start();
				// Requests are served one at a time on a background thread, so an open listener
				// cannot keep the test process alive.
				new Thread(() =>
				{
					while (mListener.IsListening)
					{
						try
						{
							var c = mListener.GetContext();
							// The path and body are queued as one string separated by a space,
							// which the tests split on the first space.
							Bodies.Enqueue(c.Request.Url.AbsolutePath + " " + new StreamReader(c.Request.InputStream).ReadToEnd());
							byte[] reply = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new JsonReturn { success = Success, message = Success ? "" : "rifiutato" }));
							c.Response.ContentLength64 = reply.Length;
							c.Response.OutputStream.Write(reply, 0, reply.Length);
							c.Response.Close();
						}
						catch { }
					}
				}) { IsBackground = true }.Start();
			}

			/// <summary>
			/// Closing the listener makes GetContext throw and IsListening turn false, which ends
			/// the serving loop.
			/// </summary>
			public void Dispose() => mListener.Close();
		}

		static UploadDocuments Upload(string Host, string Folder)
		{
			// Each instance gets a new empty CookieContainer and null as third argument, and
			// Signed is set before Start. A later test shows that Signed drops to false on a
			// connection error.
			var ud = new UploadDocuments(new Settings { Host = Host, DirectoryScansione = Folder, TimerScansioneFile = 300 }, new CookieContainer(), null);
			ud.Signed = true;
			ud.Start();
			return ud;
		}

		[Fact]
		public void UploadDocuments_PostsEachXmlFileAndRemovesIt()
		{
			using (var portale = new Ascoltatore())
			{
				string folder = TestSupport.TempDir();
				File.WriteAllText(Path.Combine(folder, "fattura.xml"), "<fattura/>");
				File.WriteAllText(Path.Combine(folder, "nota.txt"), "resta");
				var ud = Upload(portale.Host, folder);
				try
				{
					// The file disappearing is the sign of a successful upload. Single then checks
					// that exactly one request was made, so the .txt file was never posted.
					Assert.True(TestSupport.WaitUntil(() => !File.Exists(Path.Combine(folder, "fattura.xml")), 20));
					string body = portale.Bodies.Single();
					Assert.StartsWith("/Services/Pis/UploadDocumentoAttivo ", body);
					// The JSON after the path is read back as JsonPostFileXml: the unsigned bytes
					// hold the file content and no signed bytes are sent.
					var posted = JsonConvert.DeserializeObject<JsonPostFileXml>(body.Substring(body.IndexOf(' ') + 1));
					Assert.Equal("fattura.xml", posted.FileName);
					Assert.Equal("<fattura/>", Encoding.UTF8.GetString(posted.UnsignedBytes));
					Assert.Null(posted.SignedBytes);
					Assert.True(File.Exists(Path.Combine(folder, "nota.txt")));
					Assert.False(ud.DirectoryNonTrovata);
				}
				finally { ud.Stop(); }
			}
		}

		[Fact]
		public void UploadDocuments_FlagsAMissingFolderKeepsRefusedFilesAndLosesTheSignInOnAConnectionError()
		{
			// Nothing is expected to listen on port 1. The folder does not exist, so
			// DirectoryNonTrovata must become true.
			var mancante = Upload("http://127.0.0.1:1", Path.Combine(TestSupport.TempDir(), "manca"));
			Assert.True(TestSupport.WaitUntil(() => mancante.DirectoryNonTrovata, 10));
			mancante.Stop();

			using (var portale = new Ascoltatore { Success = false })
			{
				string folder = TestSupport.TempDir();
				File.WriteAllText(Path.Combine(folder, "fattura.xml"), "<fattura/>");
				var ud = Upload(portale.Host, folder);
				// Two or more requests for one file show that a refused file is posted again on a
				// later scan rather than dropped. A refusal leaves Signed as it was.
				Assert.True(TestSupport.WaitUntil(() => portale.Bodies.Count >= 2, 20));
				ud.Stop();
				Assert.True(File.Exists(Path.Combine(folder, "fattura.xml")));
				Assert.True(ud.Signed);
			}

			string cartella = TestSupport.TempDir();
			File.WriteAllText(Path.Combine(cartella, "fattura.xml"), "<fattura/>");
			// Here the connection itself fails, which must clear Signed, and the file must stay in
			// the folder.
			var spento = Upload("http://127.0.0.1:1", cartella);
			Assert.True(TestSupport.WaitUntil(() => !spento.Signed, 20));
			spento.Stop();
			Assert.True(File.Exists(Path.Combine(cartella, "fattura.xml")));
		}

		[Fact]
		public void AddBradarenEntities_ARejectedDocumentDoesNotStopTheOnesAfterIt()
		{
			using (var portale = new Ascoltatore())
			{
				var sdp = new SyncDocumentiPassivi(new Settings { Host = portale.Host, ConnessioneOracle = TestSupport.Connessione }, new CookieContainer(), null);
				sdp.Start();
				// Changing TD01 to TD01X gives a document type that is not a member. That document
				// must be refused, while the valid one queued after it is still stored.
				var rifiutato = TestSupport.Documento(TestSupport.Xml("fpr12.xml").Replace(">TD01<", ">TD01X<"));
				var buono = TestSupport.Documento(TestSupport.Xml("fpr12.xml"));
				sdp.AddBradarenEntities(new ConcurrentQueue<DocumentoPassivo>(new[] { rifiutato, buono }));
				sdp.Stop();

				string id = buono.Documento_id.ToString(), idRifiutato = rifiutato.Documento_id.ToString();
				using (var db = TestSupport.Db())
				{
					Assert.True(db.FPHEAD.Any(m => m.IDHEAD == id));
					Assert.False(db.FPHEAD.Any(m => m.IDHEAD == idRifiutato));
				}
				// Only the stored document is reported, as its id in quotes after the
				// DocumentoPassivoArchiviato path.
				Assert.Equal(new[] { "/Services/Pis/DocumentoPassivoArchiviato \"" + id + "\"" }, portale.Bodies.ToArray());
			}
		}

		[Fact]
		public void SyncDocumentiAttivi_UpdatesTheArknfdRowAndReportsIt()
		{
			string nome = TestSupport.NuovoArknfd();
			using (var portale = new Ascoltatore())
			{
				var sda = new SyncDocumentiAttivi(new Settings { Host = portale.Host, ConnessioneOracle = TestSupport.Connessione }, new CookieContainer(), null);
				sda.Start();
				var coda = new ConcurrentQueue<SdiDocumentoAttivo>(new[]
				{
					new SdiDocumentoAttivo { NomeFile = "sconosciuto.xml", enmStatoTrasmissione = enmStatoTrasmissioneDocumentoAttivo.SDI_Scartato, PublicPdfLink = "https://portale.example/x" },
					new SdiDocumentoAttivo { NomeFile = nome, enmStatoTrasmissione = enmStatoTrasmissioneDocumentoAttivo.SDI_AccettatoDalCliente, enmStatoElaborazione = enmStatoElaborazioneDocumento.Elaborato, PublicPdfLink = "https://portale.example/Pdf?f=1" }
				});
				sda.UpdateBradarenEntities(coda);
				sda.Stop();

				// The queue is drained, the unmatched entry included.
				Assert.Empty(coda);
				Assert.Equal(new[] { "/Services/Pis/DocumentoAttivoAggiornato \"" + nome + "\"" }, portale.Bodies.ToArray());
			}
			using (var db = TestSupport.Db())
			{
				// 105 is the transmission state the test expects stored for the accepted entry,
				// and the unmatched name must not gain a row.
				Assert.Equal(105, db.ARKNFD.Single(m => m.NOMEFILENFD == nome).STATOTRASMISSIONENFD);
				Assert.False(db.ARKNFD.Any(m => m.NOMEFILENFD == "sconosciuto.xml"));
			}
		}
	}
}
