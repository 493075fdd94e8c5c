/*
 * Keeps passive documents in step between a web portal and Oracle tables, using HTTP POSTs that
 * share one cookie container. While Signed is true, each timer tick asks the portal for new
 * documents. AddBradarenEntities drains a queue into the tables and reports each document back;
 * ArchiviaDocumentiBradarenVecchio only reports documents as archived; UpdatePortalEntities sends
 * flagged rows to the portal. mEnabled, set by Start, Continue, Pause and Stop, gates the tick and
 * ends each loop. Any request exception clears mSigned, which halts polling until Signed is set
 * again. Start must run first, because it creates mTimer.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Timers;
using PRIRORIO.Service.Code;
using static PRIRORIO.Service.Code.Global;
using PRIRORIO.BradarenModels;
using PRIRORIO.Shared;
using PRIRORIO.Shared.Classi;
using System.Data.Entity;

namespace PRIRORIO.Service.Models
{
	class SyncDocumentiPassivi
	{
		private bool mEnabled = false;
		/// <summary>
		/// RichiediNuoviDocumenti, DocumentoArchiviato and UpdatePortalEntity each set this false
		/// on any exception.
		/// </summary>
		private bool mSigned = false;
		private Timer mTimer;
		private Settings mSettings;
		/// <summary>
		/// Base polling period in milliseconds, taken from Settings.TimerPollingWeb and doubled
		/// while SignalR is connected.
		/// </summary>
		private int mTimerInterval = 0;
		private const int mPausaThread = 5;
		private string mSessionId = string.Empty;
		/// <summary>
		/// This value lies far in the past, so a TimerInterval read before the first run returns the
		/// 150 ms minimum.
		/// </summary>
		private DateTime mLastRunning = new DateTime(2000, 1, 1);
		private CookieContainer mCookieContainer;

		const int takeCount = 500; //numero massimo di input da scaricare alla volta

		public bool Signed { get => mSigned; set => mSigned = value; }
		public CookieContainer CookieContainer { get => mCookieContainer; set => mCookieContainer = value; }
		public Timer Timer { get => mTimer; }
		/// <summary>
		/// Gives the milliseconds left until mTimerInterval has passed since the last tick began,
		/// with a floor of 150. With mTimerInterval 10000 and 2000 ms elapsed it returns 8000; at
		/// 9900 ms elapsed, past the 9850 threshold, it returns 150.
		/// </summary>
		public int TimerInterval
		{
			get
			{
				if ((DateTime.Now - mLastRunning).TotalMilliseconds > mTimerInterval - 150)
					return 150;
				else
					return mTimerInterval - (int)(DateTime.Now - mLastRunning).TotalMilliseconds;
			}
		}

		public SyncDocumentiPassivi()
		{
			mSettings = new Settings();
			mTimerInterval = mSettings.TimerPollingWeb;
		}

		public SyncDocumentiPassivi(
			Settings Settings
		,	CookieContainer CookieContainer
		, EventLog EventLog
		)
		{

			SystemLog.EventLog = EventLog;

			mSettings = Settings;
			mCookieContainer = CookieContainer;

			mTimerInterval = mSettings.TimerPollingWeb;
		}

		/// <summary>
		/// Doubles the polling period and brings the next tick to 3 seconds; mTimer must already
		/// exist.
		/// </summary>
		public void SignalR_Connected()
		{
			mTimerInterval = mSettings.TimerPollingWeb * 2;
			mTimer.Interval = 3 * 1000;

		}

		public void SignalR_Disconnected()
		{
			mTimerInterval = mSettings.TimerPollingWeb;
			mTimer.Interval = TimerInterval;
		}

		public void Start()
		{
			mEnabled = true;
			mTimer = new Timer(3*1000);
			mTimer.Elapsed += new ElapsedEventHandler(mTimer_Elapsed);
			mTimer.Start();
		}

		public void Stop()
		{
			// Only an enabled instance touches the timer, so calling Stop before Start never
			// reaches the null mTimer.
			if (mEnabled)
			{
				mEnabled = false;
				mTimer.Stop();

			}
		}

		public void Continue()
		{
			mEnabled = true;
			mTimer.Start();
		}

		public void Pause()
		{
			mEnabled = false;
			mTimer.Stop();
		}

		public void StartDebug()
		{
			Start();
		}



		/// <summary> Timer Elapsed </summary>
		void mTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			// Elapsed is raised on a pool thread; switching the timer off first keeps a slow
			// portal call from overlapping the next tick.
			mTimer.Enabled = false;

			// Returning here, before the try, leaves the timer switched off, because the finally
			// below is never reached.
			if (!mEnabled)
				return;

			mLastRunning = DateTime.Now;

			try
			{
                try
				{
					if (mSigned)
					{
						// The result is not inspected: failures are already logged, and a
						// connection failure clears mSigned, so later ticks skip polling.
						RichiediNuoviDocumenti();

						// With mTimerInterval 10000 and a request lasting 1200 ms, the next tick
						// comes 8800 ms later, so tick starts stay about 10 s apart.
						mTimer.Interval = TimerInterval; //devo impostarlo a runtime perchè può cambiare 
					}

				}
				catch (Exception ex)
				{
					SystemLog.WriteEntry("Exception SyncDocumentiPassivi: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
				}
			}
			finally
			{
				// Restarts the countdown with the new Interval only if Pause or Stop did not run
				// during the tick.
				mTimer.Enabled = mEnabled;
			}
		}

		#region Operazioni su Tabelle di Bradaren

		#region Ottengo la lista dei nuovi documenti dal portale
		/// <summary>
		/// Posts an empty body, so the request carries only the session cookies. Any exception,
		/// including the WebException that GetResponse throws for an HTTP error status, yields
		/// ConnectionError.
		/// </summary>
		private RequestResults RichiediNuoviDocumenti()
		{
			try
			{
				string requestBody = "";
				using (var inputParams = new MemoryStream(Encoding.UTF8.GetBytes(requestBody)))
				{
					string sUri = mSettings.Host + "/Services/Pis/RichiestaDocumentiPassivi";

					HttpWebRequest request = WebRequest.Create(sUri) as HttpWebRequest;
					request.Method = "POST";
					request.ContentLength = inputParams.Length;
					request.AllowWriteStreamBuffering = true;
					request.CookieContainer = mCookieContainer;

					using (Stream requestStream = request.GetRequestStream())
					{
						requestStream.Write(inputParams.ToArray(), 0, (int)inputParams.Length);
					}

					using (var response = (HttpWebResponse)request.GetResponse())
					{
						// ContentLength is -1 when the reply has no length header, as with chunked
						// replies; that case gives PortalError even if a body arrives.
						int resLength = Convert.ToInt32(response.ContentLength);
						if (resLength > 0)
						{
							var inResponse = new MemoryStream();
							response.GetResponseStream().CopyTo(inResponse);
							var responseString = new UTF8Encoding().GetString(inResponse.ToArray());

							// Unparseable JSON throws here and is handled as ConnectionError.
							JsonReturn resObj = JsonConvert.DeserializeObject<JsonReturn>(responseString);
							if (resObj.success)
							{
								return RequestResults.NoError;
							}
							else
							{
								SystemLog.WriteEntry(
										"Unsuccess SyncDocumentiPassivi RichiediNuoviDocumenti: " + resObj.message,
										EventLogEntryType.Error
								);
								return RequestResults.InvalidRequest;
							}
						}
						else
						{
							SystemLog.WriteEntry(
									"SyncDocumentiPassivi RichiediNuoviDocumenti: errore sconosciuto",
									EventLogEntryType.Error
							);
							return RequestResults.PortalError;
						}

					}
				}

			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry(
						"Exception SyncDocumentiPassivi RichiediNuoviDocumenti: " + Funzioni.ErrorMessage(ex),
						EventLogEntryType.Error
				);
				mSigned = false;
				return RequestResults.ConnectionError;
			}
		}
		#endregion

		#region Segnalo al portale che ho aggiornato/archiviato un documento passivo
		/// <summary>
		/// DocumentoAggiornato sends Aggiornato=True and DocumentoArchiviato sends False, both to
		/// the same endpoint with the same Guid body.
		/// </summary>
		private RequestResults DocumentoAggiornato(Guid Documento_id)
		{
			return DocumentoArchiviato(Documento_id, true);
		}
		private RequestResults DocumentoArchiviato(Guid Documento_id)
		{
			return DocumentoArchiviato(Documento_id, false);
		}
		private RequestResults DocumentoArchiviato(Guid Documento_id, bool Aggiornato)
		{
			try
			{
				string requestBody = JsonConvert.SerializeObject(Documento_id);
				using (var inputParams = new MemoryStream(Encoding.UTF8.GetBytes(requestBody)))
				{
					string sUri = Uri.EscapeUriString(
						string.Format(
							"{0}/Services/Pis/DocumentoPassivoArchiviato?Aggiornato={1}",
							mSettings.Host,
							Aggiornato
						)
					);

					HttpWebRequest request = WebRequest.Create(sUri) as HttpWebRequest;
					request.Method = "POST";
					request.ContentLength = inputParams.Length;
					request.AllowWriteStreamBuffering = true;
					request.CookieContainer = mCookieContainer;

					using (Stream requestStream = request.GetRequestStream())
					{
						requestStream.Write(inputParams.ToArray(), 0, (int)inputParams.Length);
					}

					using (var response = (HttpWebResponse)request.GetResponse())
					{
						int resLength = Convert.ToInt32(response.ContentLength);
						if (resLength > 0)
						{
							var inResponse = new MemoryStream();
							response.GetResponseStream().CopyTo(inResponse);
							var responseString = new UTF8Encoding().GetString(inResponse.ToArray());

							JsonReturn resObj = JsonConvert.DeserializeObject<JsonReturn>(responseString);
							if (resObj.success)
							{
								return RequestResults.NoError;
							}
							else
							{
								SystemLog.WriteEntry(
										"Exception SyncDocumentiPassivi DocumentoArchiviato: " + resObj.message,
										EventLogEntryType.Error
								);
								return RequestResults.InvalidRequest;
							}
						}
						else
						{
							SystemLog.WriteEntry(
									"Exception SyncDocumentiPassivi DocumentoArchiviato: errore sconosciuto",
									EventLogEntryType.Error
							);
							return RequestResults.PortalError;
						}

					}
				}

			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry(
						"Exception SyncDocumentiPassivi DocumentoArchiviato: " + Funzioni.ErrorMessage(ex),
						EventLogEntryType.Error
				);
				mSigned = false;
				return RequestResults.ConnectionError;
			}
		}
		#endregion

		#region Aggiungo le entities nelle tabelle di Bradaren
		/// <summary>
		/// Runs under LockOracle, which UpdatePortalEntities also takes, so their Oracle work never
		/// overlaps. One context serves every dequeued document. Pausing ends the loop after the
		/// current document and leaves the rest queued.
		/// </summary>
		public void AddBradarenEntities(ConcurrentQueue<Shared.DocumentoPassivo> DocumentiPassivi)
		{
			try
			{
				lock (Code.Global.LockOracle)
				{

					using (OracleBradarenEntities db = new OracleBradarenEntities(mSettings.ConnessioneOracle))
					{

					Shared.DocumentoPassivo documentoPassivo;
					while (mEnabled && DocumentiPassivi.TryDequeue(out documentoPassivo))
					{

						//se non esiste un documento con la stessa chiave
						FPHEAD fpHead = db.FPHEAD.FirstOrDefault(m => m.KEYHEAD == documentoPassivo.Documento_key);
						if (fpHead == null)
						{
							//se non esiste un documento con lo stesso id portale (arriva da aggiornamento man)
							string documento_id = documentoPassivo.Documento_id.ToString();
							fpHead = db.FPHEAD.FirstOrDefault(m => m.IDPORTALEHEAD == documento_id);

							//se non esiste un documento con lo stesso id documento
								if (fpHead == null)
								{
									fpHead = db.FPHEAD.FirstOrDefault(m => m.IDHEAD == documento_id);
								}
						}

						if (fpHead == null)
						{
							// The head row and its FPIIVA, FPSCAD and FPRITE rows are saved in one
							// transaction, so either all of them are stored or none.
							using (var transaction = db.Database.BeginTransaction())
							{
								try
								{
									db.FPHEAD.Add(FPHEAD.ToEntity(db, documentoPassivo));
									db.FPIIVA.AddRange(FPIIVA.ToEntities(db, documentoPassivo));
									db.FPSCAD.AddRange(FPSCAD.ToEntities(db, documentoPassivo));
									db.FPRITE.AddRange(FPRITE.ToEntities(db, documentoPassivo));
									db.SaveChanges();
									transaction.Commit();

									// Reported only after the commit; the result is ignored,
									// because DocumentoArchiviato logs its own failures.
									DocumentoArchiviato(documentoPassivo.Documento_id);

								}
								catch (Exception ex)
								{
									SystemLog.WriteEntry("Exception SyncDocumentiPassivi AddBradarenEntities: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
									// The context is reused for the next document, so added
									// entities are detached after the rollback; left attached,
									// every later SaveChanges would try to insert them again.
									transaction.Rollback();
									foreach (var entry in db.ChangeTracker.Entries().Where(m => m.State == EntityState.Added).ToList())
										entry.State = EntityState.Detached;
								}
							}
						}
						else
						{
							// Updates have no transaction and no per-item catch: an exception here
							// reaches the outer catch and ends the run, leaving the remaining
							// documents in the queue.
							fpHead.UpdateEntity(db, documentoPassivo);
							db.SaveChanges();
							DocumentoAggiornato(documentoPassivo.Documento_id);
						}

					}

				}
				}

			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception SyncDocumentiPassivi AddBradarenEntities_0: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
			}
		}
		#endregion

		#region Indico come archiviati documenti con data vecchia non voluti da Bradaren
		/// <summary>
		/// Reports every dequeued document as archived without touching Oracle, so it takes no
		/// lock; results are ignored.
		/// </summary>
		public void ArchiviaDocumentiBradarenVecchio(ConcurrentQueue<Shared.DocumentoPassivo> DocumentiPassivi)
		{
			Shared.DocumentoPassivo documentoPassivo;
			while (mEnabled && DocumentiPassivi.TryDequeue(out documentoPassivo))
			{
				DocumentoArchiviato(documentoPassivo.Documento_id);
			}
		}
		#endregion

		#region Aggiorno il portale dei documenti aggiornati da Bradaren
		public void UpdatePortalEntities()
		{
			try
			{
				lock (Code.Global.LockOracle)
				{
					using (OracleBradarenEntities db = new OracleBradarenEntities(mSettings.ConnessioneOracle))
					{

					// A length of 36 matches a Guid in its hyphenated text form, which the Guid
					// constructor below parses; other IDPORTALEHEAD values are skipped.
					List<FPHEAD> fpHeads = db.FPHEAD.Where(m => m.AGGIORNAMENTOHEAD == (int)enmStatoAggiornamentoDocumento.DaAggiornare && m.IDPORTALEHEAD.Length == 36).ToList();
					foreach (FPHEAD fpHead in fpHeads)
					{
						if (!mEnabled) break;
						RequestResults result = UpdatePortalEntity(new Shared.DocumentoPassivo()
						{
							Documento_id = new Guid(fpHead.IDPORTALEHEAD),
							enmStatoBradaren = fpHead.enmStatoBradaren,
							Registrazione_Esercizio = fpHead.ESERCIZIOREGHEAD,
							Registrazione_Reparto = fpHead.REPARTOCGHEAD,
							Registrazione_Numero = fpHead.NUMEROREGCGHEAD
						});

						// A portal rejection (InvalidRequest) also marks the row done, so it is
						// not resent; ConnectionError and PortalError leave it DaAggiornare for
						// the next call. A ConnectionError clears mSigned but does not end this
						// loop.
						if (result == RequestResults.NoError || result == RequestResults.InvalidRequest)
						{
							fpHead.AGGIORNAMENTOHEAD = (int)enmStatoAggiornamentoDocumento.Aggiornato;
						}
						
					}

					try
					{
						// All rows are saved at once: if this fails, every mark is lost and those
						// rows are sent again next time, including after a break on mEnabled.
						db.SaveChanges();
					}
					catch (Exception ex)
					{
						SystemLog.WriteEntry("Exception SyncDocumentiPassivi UpdateBradarenEntities: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
					}

				}
				}

			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception SyncDocumentiPassivi UpdateBradarenEntities_0:" + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
			}
		}
		private RequestResults UpdatePortalEntity(Shared.DocumentoPassivo DocumentoPassivo)
		{
			try
			{
				string requestBody = JsonConvert.SerializeObject(DocumentoPassivo);
				using (var inputParams = new MemoryStream(Encoding.UTF8.GetBytes(requestBody)))
				{
					string sUri = mSettings.Host + "/Services/Pis/DocumentoPassivoAggiornamento";

					HttpWebRequest request = WebRequest.Create(sUri) as HttpWebRequest;
					request.Method = "POST";
					request.ContentLength = inputParams.Length;
					request.AllowWriteStreamBuffering = true;
					request.CookieContainer = mCookieContainer;

					using (Stream requestStream = request.GetRequestStream())
					{
						requestStream.Write(inputParams.ToArray(), 0, (int)inputParams.Length);
					}

					using (var response = (HttpWebResponse)request.GetResponse())
					{
						int resLength = Convert.ToInt32(response.ContentLength);
						if (resLength > 0)
						{
							var inResponse = new MemoryStream();
							response.GetResponseStream().CopyTo(inResponse);
							var responseString = new UTF8Encoding().GetString(inResponse.ToArray());

							JsonReturn resObj = JsonConvert.DeserializeObject<JsonReturn>(responseString);
							if (resObj.success)
							{
								return RequestResults.NoError;
							}
							else
							{
								SystemLog.WriteEntry(
										"Exception SyncDocumentiPassivi UpdatePortalEntity: " + resObj.message,
										EventLogEntryType.Error
								);
								return RequestResults.InvalidRequest;
							}
						}
						else
						{
							SystemLog.WriteEntry(
									"Exception SyncDocumentiPassivi UpdatePortalEntity: errore sconosciuto",
									EventLogEntryType.Error
							);
							return RequestResults.PortalError;
						}

					}
				}

			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry(
						"Exception SyncDocumentiPassivi UpdatePortalEntity: " + Funzioni.ErrorMessage(ex),
						EventLogEntryType.Error
				);
				mSigned = false;
				return RequestResults.ConnectionError;
			}
		}
		#endregion

		#endregion

		/// <summary>
		/// ConnectionError: any exception, with mSigned cleared. PortalError: a reply without a
		/// positive length. InvalidRequest: success false. NoError: success true.
		/// </summary>
		enum RequestResults
		{
			ConnectionError,
			PortalError,
			InvalidRequest,
			NoError
		}
	}
}
