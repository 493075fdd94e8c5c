// Stand-in for the web portal that GarriTro talks to (not to be had here): a small HTTP server
// with the SignalR hub "ServicesHub", on 127.0.0.1. It answers the endpoints the service calls
// and writes every request it gets to its output.
//   PortalStub.exe <port> <user> <password> <data folder> [<minimum version>]
// The data folder holds: *.xml, supplier invoices pushed by RichiestaDocumentiPassivi until
// they are reported archived (id and key come from the file name and time, so touching a file
// pushes it again under a new id); *.json, status of own invoices (SdiDocumentoAttivo, one or
// a list) pushed by RichiestaDocumentiAttivi until reported updated; ZipXslFattura.zip, sent at
// logon; any other *.zip, pushed once with sendZip (then renamed *.sent); upload/, where
// UploadDocumentoAttivo stores the files posted to it.
using Microsoft.AspNet.SignalR;
using Microsoft.Owin;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json;
using Owin;
using PRIRORIO.Shared;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace PortalStub
{
	public class ServicesHub : Hub
	{
		public void Ping(string Host, string SessionId)
		{
			Program.Log($"HUB Ping {Host} {SessionId}");
			Clients.Caller.replyPing();
		}

		public override System.Threading.Tasks.Task OnConnected()
		{
			Program.Connections[Context.ConnectionId] = Context.QueryString["SessionID"];
			Program.Log($"HUB Connected {Context.QueryString["SessionID"]}");
			return base.OnConnected();
		}

		public override System.Threading.Tasks.Task OnDisconnected(bool stopCalled)
		{
			Program.Connections.TryRemove(Context.ConnectionId, out _);
			Program.Log("HUB Disconnected");
			return base.OnDisconnected(stopCalled);
		}
	}

	public static class Program
	{
		public static readonly ConcurrentDictionary<string, string> Connections = new ConcurrentDictionary<string, string>();
		static readonly ConcurrentDictionary<string, bool> Sessions = new ConcurrentDictionary<string, bool>();
		static readonly ConcurrentDictionary<Guid, bool> Archiviati = new ConcurrentDictionary<Guid, bool>();
		static readonly ConcurrentDictionary<string, bool> AttiviAggiornati = new ConcurrentDictionary<string, bool>();
		static string Root, User, Password, MinVersion, Data;

		public static void Log(string Line)
		{
			lock (Connections) { Console.WriteLine(Line); Console.Out.Flush(); }
		}

		static void Main(string[] args)
		{
			Root = $"http://127.0.0.1:{args[0]}";
			User = args[1];
			Password = args[2];
			Data = Path.GetFullPath(args[3]);
			MinVersion = args.Length > 4 ? args[4] : "";
			Directory.CreateDirectory(Path.Combine(Data, "upload"));
			using (WebApp.Start(Root + "/", Startup))
			{
				Log($"PortalStub listening on {Root}/ with data folder {Data}");
				var zipTimer = new Timer(_ => PushZips(), null, 1000, 1000);
				Thread.Sleep(Timeout.Infinite);
			}
		}

		static void Startup(IAppBuilder app)
		{
			app.Map("/Services", a => a.Run(async c =>
			{
				string body = new StreamReader(c.Request.Body).ReadToEnd();
				Log($"{c.Request.Method} {c.Request.Path}{c.Request.QueryString} {body}");
				object reply = Handle(c, body);
				byte[] bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply));
				c.Response.ContentType = "application/json";
				c.Response.ContentLength = bytes.Length;
				await c.Response.WriteAsync(bytes);
			}));
			app.MapSignalR();
		}

		static object Handle(IOwinContext c, string Body)
		{
			// The credentials come in a form body; the other values in the query string.
			IFormCollection form = Microsoft.Owin.Helpers.WebHelpers.ParseForm(Body);
			string q(string k) => c.Request.Query[k] ?? form[k];
			string b64(string k) { try { return Encoding.UTF8.GetString(Convert.FromBase64String(q(k) ?? "")); } catch { return ""; } }
			string session = c.Request.Cookies["SessionID"];
			bool signed = session != null && Sessions.ContainsKey(session);
			bool credenziali = b64("Username") == User && b64("Password") == Password;

			switch (c.Request.Path.Value)
			{
				case "/LoginService/Verify":
					return new { success = credenziali, message = credenziali ? "" : "Credenziali errate" };
				case "/LoginService/Logon":
					if (!credenziali) return new { success = false, message = "Credenziali errate", model = (object)null };
					if (string.CompareOrdinal(b64("Version"), MinVersion) < 0)
						return new { success = false, message = "Aggiornamento richiesto", model = (object)new { NeedUpdate = true } };
					string id = Guid.NewGuid().ToString();
					Sessions[id] = true;
					c.Response.Cookies.Append("SessionID", id);
					var model = new Dictionary<string, object> { ["SessionID"] = id };
					string xsl = Path.Combine(Data, "ZipXslFattura.zip");
					if (File.Exists(xsl)) model["ZipXslFattura"] = Convert.ToBase64String(File.ReadAllBytes(xsl));
					return new { success = true, message = "", model };
				case "/LoginService/SessionIsValid":
					return new { success = signed, message = "", model = new { Portale_ServizioConnesso = Connections.Values.Contains(session) } };
			}
			if (!signed) return new { success = false, message = "Sessione non valida" };
			var hub = GlobalHost.ConnectionManager.GetHubContext<ServicesHub>();
			var clients = Connections.Where(x => x.Value == session).Select(x => x.Key).ToList();
			switch (c.Request.Path.Value)
			{
				case "/Pis/RichiestaDocumentiPassivi":
					var passivi = Directory.GetFiles(Data, "*.xml").Select(DocumentoPassivo).Where(d => !Archiviati.ContainsKey(d.Documento_id)).ToList();
					if (passivi.Count > 0) hub.Clients.Clients(clients).syncDocumentiPassivi(passivi);
					Log($"PUSH syncDocumentiPassivi {passivi.Count}");
					break;
				case "/Pis/DocumentoPassivoArchiviato":
					Archiviati[JsonConvert.DeserializeObject<Guid>(Body)] = true;
					Log($"ARCHIVIATO {JsonConvert.DeserializeObject<Guid>(Body)} Aggiornato={q("Aggiornato")}");
					break;
				case "/Pis/DocumentoPassivoAggiornamento":
					var doc = JsonConvert.DeserializeObject<DocumentoPassivo>(Body);
					Log($"AGGIORNAMENTO {doc.Documento_id} {doc.enmStatoBradaren} {doc.RiferimentoRegistrazione()}");
					break;
				case "/Pis/RichiestaDocumentiAttivi":
					var attivi = Directory.GetFiles(Data, "*.json").SelectMany(DocumentiAttivi).Where(d => !AttiviAggiornati.ContainsKey(d.NomeFile)).ToList();
					if (attivi.Count > 0) hub.Clients.Clients(clients).syncDocumentiAttivi(attivi);
					Log($"PUSH syncDocumentiAttivi {attivi.Count}");
					break;
				case "/Pis/DocumentoAttivoAggiornato":
					AttiviAggiornati[JsonConvert.DeserializeObject<string>(Body)] = true;
					Log($"ATTIVO AGGIORNATO {JsonConvert.DeserializeObject<string>(Body)}");
					break;
				case "/Pis/UploadDocumentoAttivo":
					var file = JsonConvert.DeserializeObject<JsonPostFileXml>(Body);
					File.WriteAllBytes(Path.Combine(Data, "upload", Path.GetFileName(file.FileName)), file.UnsignedBytes);
					Log($"UPLOAD {file.FileName} {file.UnsignedBytes.Length} bytes");
					break;
				default:
					c.Response.StatusCode = 404;
					return new { success = false, message = "Not found" };
			}
			return new { success = true, message = "" };
		}

		static DocumentoPassivo DocumentoPassivo(string FilePath)
		{
			var info = new FileInfo(FilePath);
			byte[] hash = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(info.Name + info.LastWriteTimeUtc.Ticks));
			var id = new Guid(hash);
			return new DocumentoPassivo
			{
				Documento_id = id,
				Documento_key = Path.GetFileNameWithoutExtension(info.Name),
				NomeFile = info.Name,
				Xml = File.ReadAllText(FilePath),
				Data_Ricezione_Intermediario = info.LastWriteTime.Date,
				Identificativo_SDI = BitConverter.ToUInt32(hash, 0),
				PublicPdfLink = $"{Root}/Pdf/{id}.pdf"
			};
		}

		static IEnumerable<SdiDocumentoAttivo> DocumentiAttivi(string FilePath)
		{
			string json = File.ReadAllText(FilePath).Trim();
			return json.StartsWith("[") ? JsonConvert.DeserializeObject<List<SdiDocumentoAttivo>>(json) : new List<SdiDocumentoAttivo> { JsonConvert.DeserializeObject<SdiDocumentoAttivo>(json) };
		}

		static void PushZips()
		{
			foreach (string zip in Directory.GetFiles(Data, "*.zip").Where(f => Path.GetFileName(f) != "ZipXslFattura.zip"))
			{
				if (Connections.IsEmpty) return;
				GlobalHost.ConnectionManager.GetHubContext<ServicesHub>().Clients.All.sendZip(Path.GetFileName(zip), File.ReadAllBytes(zip));
				File.Move(zip, zip + ".sent");
				Log($"PUSH sendZip {Path.GetFileName(zip)}");
			}
		}
	}
}
