/*
 * Polls the portal on a timer while signed in, and writes status records handed to it into the ERP
 * table ARKNFD, reporting each saved row back to the portal. Start creates the timer, so the
 * SignalR handlers, Stop, Pause and Continue only work after it. The timer callback and
 * UpdateBradarenEntities share mEnabled: clearing it stops both the polling and the draining of
 * the queue. PostPortale is the single route to the portal, and an exception there clears Signed,
 * which halts polling until a caller sets it again.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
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

namespace PRIRORIO.Service.Models
{
	/// <summary>
	/// Twin of SyncDocumentiPassivi for the company's own invoices: asks the portal on a timer
	/// for their exchange-system status (the portal answers over SignalR), writes it into ARKNFD
	/// and reports each updated document.
	/// </summary>
	class SyncDocumentiAttivi
	{
		private bool mEnabled = false;
		private bool mSigned = false;
		private Timer mTimer;
		private Settings mSettings;
		private int mTimerInterval = 0;
		/// <summary>
		/// Starting far in the past makes TimerInterval give 150 ms until the first run records its
		/// time.
		/// </summary>
		private DateTime mLastRunning = new DateTime(2000, 1, 1);
		private CookieContainer mCookieContainer;

		public bool Signed { get => mSigned; set => mSigned = value; }
		public CookieContainer CookieContainer { get => mCookieContainer; set => mCookieContainer = value; }
		/// <summary>
		/// The rest of mTimerInterval since the last run, never less than 150 ms.
		/// </summary>
		public int TimerInterval
		{
			get
			{
				// With mTimerInterval 30000 and the last run 10000 ms ago this gives 30000 - 10000
				// = 20000; with the last run 29900 ms ago, 29900 > 29850, so it gives the 150 ms
				// floor.
				if ((DateTime.Now - mLastRunning).TotalMilliseconds > mTimerInterval - 150)
					return 150;
				else
					return mTimerInterval - (int)(DateTime.Now - mLastRunning).TotalMilliseconds;
			}
		}

		public SyncDocumentiAttivi(
			Settings Settings
		,	CookieContainer CookieContainer
		,	EventLog EventLog
		)
		{
			// The log is process-wide, so this replaces whatever EventLog another component set.
			SystemLog.EventLog = EventLog;

			mSettings = Settings;
			mCookieContainer = CookieContainer;
			mTimerInterval = mSettings.TimerPollingWeb;
		}

		public void SignalR_Connected()
		{
			// While SignalR is connected the poll period doubles, for example 30000 to 60000 ms,
			// and the next tick is brought forward to 3 s.
			mTimerInterval = mSettings.TimerPollingWeb * 2;
			mTimer.Interval = 3 * 1000;
		}

		public void SignalR_Disconnected()
		{
			mTimerInterval = mSettings.TimerPollingWeb;
			// Reschedules from the time of the last run, so polling resumes at the normal period
			// without waiting a full interval.
			mTimer.Interval = TimerInterval;
		}

		public void Start()
		{
			mEnabled = true;
			mTimer = new Timer(3 * 1000);
			mTimer.Elapsed += new ElapsedEventHandler(mTimer_Elapsed);
			mTimer.Start();
		}

		public void Stop()
		{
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

		void mTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			// System.Timers raises Elapsed on pool threads, so the timer is switched off for the
			// whole run to keep runs from overlapping.
			mTimer.Enabled = false;

			if (!mEnabled)
				return;

			try
			{
				// When not signed in, the interval is left unchanged, so the timer keeps ticking
				// at its previous period until Signed is set.
				if (mSigned)
				{
					PostPortale("/Services/Pis/RichiestaDocumentiAttivi", "");
					// This runs before finally updates mLastRunning, so it measures from the
					// previous run: 29.9 s earlier gives 150 ms, and the tick 150 ms later gives
					// 29850.
					mTimer.Interval = TimerInterval;
				}
			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception SyncDocumentiAttivi: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
			}
			finally
			{
				mLastRunning = DateTime.Now;
				// Re-enables the timer only if no Stop or Pause happened during the run.
				mTimer.Enabled = mEnabled;
			}
		}

		#region Aggiorno lo stato dei documenti attivi nella tabella ARKNFD di Bradaren
		/// <summary>
		/// Drains the queue under the global Oracle lock; a document whose file name has no ARKNFD
		/// row is left alone.
		/// </summary>
		public void UpdateBradarenEntities(ConcurrentQueue<SdiDocumentoAttivo> DocumentiAttivi)
		{
			try
			{
				// The whole queue is drained while holding the lock that every ERP writer takes.
				lock (Global.LockOracle)
				{
					using (OracleBradarenEntities db = new OracleBradarenEntities(mSettings.ConnessioneOracle))
					{
						SdiDocumentoAttivo documentoAttivo;
						// Clearing mEnabled stops the loop and leaves the remaining documents
						// queued.
						while (mEnabled && DocumentiAttivi.TryDequeue(out documentoAttivo))
						{
							try
							{
								string nomeFile = documentoAttivo.NomeFile;
								ARKNFD arknfd = db.ARKNFD.FirstOrDefault(m => m.NOMEFILENFD == nomeFile);
								if (arknfd == null)
								{
									SystemLog.WriteEntry("SyncDocumentiAttivi UpdateBradarenEntities: ARKNFD not found for \"" + nomeFile + "\"", EventLogEntryType.Warning);
									continue;
								}
								arknfd.UpdateEntityFrom(db, documentoAttivo);
								// Each document is saved separately. A failure is logged by the
								// catch below and the loop moves on, and the failed document is
								// not requeued.
								db.SaveChanges();

								// The result is ignored: the row stays saved even when the report
								// to the portal fails.
								PostPortale("/Services/Pis/DocumentoAttivoAggiornato", JsonConvert.SerializeObject(nomeFile));
							}
							catch (Exception ex)
							{
								SystemLog.WriteEntry("Exception SyncDocumentiAttivi UpdateBradarenEntities: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// Also catches a failure to open the database connection, in which case nothing is
				// dequeued.
				SystemLog.WriteEntry("Exception SyncDocumentiAttivi UpdateBradarenEntities_0: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
			}
		}
		#endregion

		/// <summary>
		/// Posts to the portal; false on an unsuccessful answer, and on a connection error, which
		/// also clears Signed.
		/// </summary>
		private bool PostPortale(string Path, string RequestBody)
		{
			try
			{
				using (var inputParams = new MemoryStream(Encoding.UTF8.GetBytes(RequestBody)))
				{
					HttpWebRequest request = WebRequest.Create(mSettings.Host + Path) as HttpWebRequest;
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
						// An unknown length (-1) is treated the same as an empty answer.
						if (Convert.ToInt32(response.ContentLength) > 0)
						{
							var inResponse = new MemoryStream();
							response.GetResponseStream().CopyTo(inResponse);
							JsonReturn resObj = JsonConvert.DeserializeObject<JsonReturn>(new UTF8Encoding().GetString(inResponse.ToArray()));
							if (resObj.success) return true;
							SystemLog.WriteEntry("Unsuccess SyncDocumentiAttivi " + Path + ": " + resObj.message, EventLogEntryType.Error);
						}
						else
						{
							SystemLog.WriteEntry("SyncDocumentiAttivi " + Path + ": errore sconosciuto", EventLogEntryType.Error);
						}
						return false;
					}
				}
			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception SyncDocumentiAttivi " + Path + ": " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
				// Only a thrown exception clears Signed; an unsuccessful JSON answer leaves it
				// set.
				mSigned = false;
				return false;
			}
		}
	}
}
