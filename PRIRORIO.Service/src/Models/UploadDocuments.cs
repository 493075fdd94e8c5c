/*
 * Scans the folder named in the settings on a timer and posts each .xml file to the portal as JSON
 * holding its name and bytes. A file is deleted only after the portal answers with success, so
 * failed files stay and are retried at the next scan. Start creates the timer with a fixed
 * TimerScansioneFile interval. Stop, Pause and Continue only toggle mEnabled and the timer, and
 * the callback checks mEnabled and Signed again before each file. An exception while sending
 * clears Signed, which ends the current scan and skips later ones until a caller sets it back.
 */
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Timers;
using PRIRORIO.Service.Code;
using PRIRORIO.Shared;
using static PRIRORIO.Service.Code.Global;

namespace PRIRORIO.Service.Models
{
	/// <summary>
	/// Every TimerScansioneFile, while signed in, sends each .xml file that the ERP wrote into
	/// DirectoryScansione to the portal; a sent file leaves the folder.
	/// </summary>
	class UploadDocuments
	{
		private bool mEnabled = false;
		private bool mSigned = false;
		private Timer mTimer;
		private Settings mSettings;
		private CookieContainer mCookieContainer;

		public bool Signed { get => mSigned; set => mSigned = value; }
		public CookieContainer CookieContainer { get => mCookieContainer; set => mCookieContainer = value; }
		/// <summary>
		/// True when DirectoryScansione did not exist at the last scan.
		/// </summary>
		public bool DirectoryNonTrovata { get; private set; }

		public UploadDocuments(
			Settings Settings
		,	CookieContainer CookieContainer
		,	EventLog EventLog
		)
		{
			// The log is process-wide, so this replaces whatever EventLog another component set.
			SystemLog.EventLog = EventLog;

			mSettings = Settings;
			mCookieContainer = CookieContainer;
		}

		public void Start()
		{
			mEnabled = true;
			mTimer = new Timer(mSettings.TimerScansioneFile);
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
			// The timer is switched off during the scan so that a slow upload cannot overlap the
			// next tick.
			mTimer.Enabled = false;

			if (!mEnabled)
				return;

			try
			{
				// Checked on every tick, even when not signed in, so DirectoryNonTrovata stays
				// current.
				DirectoryNonTrovata = !Directory.Exists(mSettings.DirectoryScansione);
				if (mSigned && !DirectoryNonTrovata)
				{
					// The file list is taken once per scan; a file that disappears before it is
					// read is handled by the FileNotFoundException below.
					foreach (string file in Directory.GetFiles(mSettings.DirectoryScansione, "*.xml"))
					{
						// Stops mid-scan after Stop or Pause, or after a send failure cleared
						// Signed.
						if (!mEnabled || !mSigned) break;
						InviaDocumento(file);
					}
				}
			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception UploadDocuments: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
			}
			finally
			{
				// Re-enables the timer only if no Stop or Pause happened during the scan.
				mTimer.Enabled = mEnabled;
			}
		}

		#region Invio al portale di un documento della directory di scansione
		private void InviaDocumento(string FilePath)
		{
			byte[] bytes;
			try
			{
				bytes = File.ReadAllBytes(FilePath);
			}
			catch (FileNotFoundException)
			{
				SystemLog.WriteEntry(string.Format(Resource.Validate_NomeFile_Documento_Esistente, FilePath), EventLogEntryType.Warning);
				return;
			}

			try
			{
				// Json.NET writes the byte array as a base64 string.
				string requestBody = JsonConvert.SerializeObject(new JsonPostFileXml()
				{
					FileName = Path.GetFileName(FilePath),
					UnsignedBytes = bytes
				});
				using (var inputParams = new MemoryStream(Encoding.UTF8.GetBytes(requestBody)))
				{
					string sUri = mSettings.Host + "/Services/Pis/UploadDocumentoAttivo";

					HttpWebRequest request = WebRequest.Create(sUri) as HttpWebRequest;
					request.Method = "POST";
					request.ContentType = "application/json";
					request.ContentLength = inputParams.Length;
					request.AllowWriteStreamBuffering = true;
					request.CookieContainer = mCookieContainer;

					using (Stream requestStream = request.GetRequestStream())
					{
						requestStream.Write(inputParams.ToArray(), 0, (int)inputParams.Length);
					}

					using (var response = (HttpWebResponse)request.GetResponse())
					{
						// An unknown length (-1) counts as no answer, and the file stays for the
						// next scan.
						int resLength = Convert.ToInt32(response.ContentLength);
						if (resLength > 0)
						{
							var inResponse = new MemoryStream();
							response.GetResponseStream().CopyTo(inResponse);
							var responseString = new UTF8Encoding().GetString(inResponse.ToArray());

							JsonReturn resObj = JsonConvert.DeserializeObject<JsonReturn>(responseString);
							if (resObj.success)
							{
								File.Delete(FilePath);
								SystemLog.WriteEntry("UploadDocuments> File sent: \"" + FilePath + "\"", EventLogEntryType.Information);
							}
							else
							{
								SystemLog.WriteEntry("Unsuccess UploadDocuments InviaDocumento: " + resObj.message, EventLogEntryType.Error);
							}
						}
						else
						{
							SystemLog.WriteEntry("UploadDocuments InviaDocumento: errore sconosciuto", EventLogEntryType.Error);
						}
					}
				}
			}
			catch (Exception ex)
			{
				SystemLog.WriteEntry("Exception UploadDocuments InviaDocumento: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
				// Clearing Signed breaks the current scan loop after this file.
				mSigned = false;
			}
		}
		#endregion
	}
}
