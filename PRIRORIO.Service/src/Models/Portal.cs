/*
 * Keeps a Windows service logged in to a remote portal and relays portal data to three worker
 * objects (upload, outgoing-document sync, incoming-document sync). Start creates the workers and
 * two timers. The 5-second timer signs in when needed, watches the SignalR connection for a stuck
 * state and passes queued documents to the workers. The 20-second, then 3-minute, monitor timer
 * posts a status report, checks the session and pings the hub. Sign-in state and the cookie
 * container live here and are pushed to every worker through the Signed and CookieContainer
 * setters. SignalR callbacks fill two concurrent queues that the 5-second timer hands on.
 */
using PRIRORIO.Service.Code;
using PRIRORIO.Shared;
using PRIRORIO.WebUpdate;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;

namespace PRIRORIO.Service.Models
{
    internal class Portal
    {
        public delegate void NeedUpdate_Handler(object sender);
        public delegate void NeedRestart_Handler(object sender);
        /// <summary>
        /// Raised from SignIn when a failed logon's model carries NeedUpdate set to true.
        /// </summary>
        public event NeedUpdate_Handler OnNeedUpdate;
        /// <summary>
        /// Raised after Stop when the hub connection has sat in Connecting or Reconnecting for more
        /// than 60 timer ticks.
        /// </summary>
        public event NeedRestart_Handler OnNeedRestart;

        /// <summary>
        /// Both monitor credentials are Base64 of UTF-8 text, computed once when the type loads,
        /// and are appended unchanged to the monitor query string in SendStatusToMonitor.
        /// </summary>
        public readonly static string MonitorUsername = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("GarriTro"));

        public readonly static string MonitorPassword = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("MONITOR_PASSWORD_PLACEHOLDER"));

        private Settings mSettings;
        private System.Timers.Timer mTimer;
        private System.Timers.Timer mTimerMonitor;
        private bool mEnabled = false;
        private bool mSigned = false;
        private string mSessionId = string.Empty;

        /// <summary>
        /// Counts consecutive sign-in failures that look like the server being down. It throttles
        /// logging to one entry per 51 such failures and is reset by a successful sign-in.
        /// </summary>
        private int mCounter_UrlNotFound = 0;
        /// <summary>
        /// Counts consecutive session checks where the portal reports the service as not connected.
        /// VerifySession compares it with a limit of about nine minutes' worth of monitor ticks.
        /// </summary>
        private int mCounter_PortaleServizioDisconnesso = 0;

        /// <summary>
        /// Last hub state seen by the 5-second timer. Together with the next counter it detects a
        /// connection that stays in Connecting or Reconnecting.
        /// </summary>
        private ConnectionState mSignalR_PreviousConnectionState = ConnectionState.Disconnected;
        private int mSignalR_SameConnectionStateCount = 0;

        /// <summary>
        /// Incremented on each monitor tick while the hub is connected and reset to 0 when the
        /// server's replyPing arrives. At 3 the connection is aborted.
        /// </summary>
        private int mSignalR_NoReplyPing = 0;

        private CookieContainer mCookieContainer;

        private UploadDocuments mUD;
        private SyncDocumentiAttivi mSDA;
        private SyncDocumentiPassivi mSDP;

        /// <summary>
        /// Filled by SignalR callbacks on the client's threads and read by the timer thread in
        /// WorkOnBradarenEntities, hence the concurrent queues.
        /// </summary>
        private ConcurrentQueue<DocumentoPassivo> mDocumentiPassivi = new ConcurrentQueue<DocumentoPassivo>();
        private ConcurrentQueue<SdiDocumentoAttivo> mDocumentiAttivi = new ConcurrentQueue<SdiDocumentoAttivo>();

        public string SessionId { get { return mSessionId; } }

        public UploadDocuments UploadDocuments { get { return mUD; } }

        public SyncDocumentiAttivi SyncDocumentiAttivi { get { return mSDA; } }

        public SyncDocumentiPassivi SyncDocumentiPassivi { get { return mSDP; } }

        public Settings Settings { get { return mSettings; } }

        /// <summary>
        /// The setter needs Start to have run, because it writes through to the three workers that
        /// Start creates. mTimer_Elapsed updates the field directly when it only needs to lower it.
        /// </summary>
        public bool Signed
        {
            get { return mSigned; }
            set
            {
                mSigned = value;
                mUD.Signed = mSigned;
                mSDA.Signed = mSigned;
                mSDP.Signed = mSigned;
            }
        }

        /// <summary>
        /// Setting a container hands the same instance to every worker, so all requests share the
        /// session cookies obtained by SignIn.
        /// </summary>
        public CookieContainer CookieContainer
        {
            get { return mCookieContainer; }
            set
            {
                mCookieContainer = value;
                mUD.CookieContainer = mCookieContainer;
                mSDA.CookieContainer = mCookieContainer;
                mSDP.CookieContainer = mCookieContainer;
            }
        }

        public Portal()
        {
            mSettings = new Settings();
        }

        /// <summary>
        /// Routes the global log to the service's event log before Settings is built.
        /// </summary>
        public Portal(EventLog EventLog)
        {
            Global.SystemLog.EventLog = EventLog;
            mSettings = new Settings();
        }

        /// <summary>
        /// The workers get mCookieContainer while it is still null. The first SignIn replaces it
        /// through the property, which passes the new container on. The monitor timer's first tick
        /// comes after 20 s; its handler then switches it to 3 minutes.
        /// </summary>
        public void Start(ServiceBase sb)
        {
            mUD = new UploadDocuments(mSettings, mCookieContainer, Global.SystemLog.EventLog);
            mUD.Start();
            mSDA = new SyncDocumentiAttivi(mSettings, mCookieContainer, Global.SystemLog.EventLog);
            mSDA.Start();
            mSDP = new SyncDocumentiPassivi(mSettings, mCookieContainer, Global.SystemLog.EventLog);
            mSDP.Start();

            mEnabled = true;

            // The interval is 5000 ms; the handler disables the timer while it runs and re-enables
            // it afterwards, so ticks never overlap.
            mTimer = new System.Timers.Timer(5000);
            mTimer.Elapsed += new ElapsedEventHandler(mTimer_Elapsed);
            mTimer.Start();

            mTimerMonitor = new System.Timers.Timer(20000);
            mTimerMonitor.Elapsed += mTimerMonitor_Elapsed;
            mTimerMonitor.Start();
        }

        /// <summary>
        /// Clearing mEnabled first makes both timer handlers and the SignalR callbacks stop acting.
        /// Signed = false then pushes the unsigned state to the workers before the hub is stopped
        /// and the workers themselves are stopped.
        /// </summary>
        public void Stop()
        {
            if (mEnabled)
            {
                mEnabled = false;
                mTimer.Stop();
                mTimerMonitor.Stop();
                Signed = false;
            }

            if (mHubConnection != null)
            {
                AbortSignalR();
            }

            mUD.Stop();
            mSDA.Stop();
            mSDP.Stop();
        }

        public void Continue()
        {
            mUD.Continue();
            mSDA.Continue();
            mSDP.Continue();
        }

        public void Pause()
        {
            mUD.Pause();
            mSDA.Pause();
            mSDP.Pause();
        }

        /// <summary>
        /// Runs the status report, the session check and the ping in that order. The finally block
        /// sets the 3-minute interval, so only the first tick uses 20 s. The timer is re-enabled
        /// only if the portal is still enabled.
        /// </summary>
        private void mTimerMonitor_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                mTimerMonitor.Enabled = false;
                if (mEnabled)
                {
                 SendStatusToMonitor();
                 VerifySession();
                 PingSignalR();
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("mTimerMonitor_Elapsed: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
            finally
            {
                mTimerMonitor.Interval = 60000 * 3;
                mTimerMonitor.Enabled = mEnabled;
            }
        }

        /// <summary>
        /// Returning before the try leaves the timer disabled, so a tick that arrives after Stop
        /// ends the cycle for good.
        /// </summary>
        private void mTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            mTimer.Enabled = false;
            if (!mEnabled) return;
            try
            {
                if (mEnabled)
                {
                    // The portal counts as signed only while every worker still reports signed;
                    // any one worker dropping out forces a new sign-in.
                    mSigned &= mUD.Signed;
                    mSigned &= mSDA.Signed;
                    mSigned &= mSDP.Signed;

                    Global.SystemLog.WriteEntryOnlyToDebugWindow($"Signed: {mSigned}", EventLogEntryType.Information);
                    if (mHubConnection != null)
                    {
                        Global.SystemLog.WriteEntryOnlyToDebugWindow("HubConnectionState: " + mHubConnection.State.ToString(), EventLogEntryType.Information);
                    }

                    // When unsigned, sign-in is attempted only with no hub or a fully disconnected
                    // one. A connected hub is aborted first, so a later tick sees it Disconnected
                    // and signs in. Connecting or Reconnecting states are left alone to settle.
                    if (!mSigned)
                    {
                        if (mHubConnection == null)
                        {
                            Signed = SignIn();
                        }
                        else
                        {
                            if (mHubConnection.State == ConnectionState.Connected)
                            {
                                AbortSignalR();
                            }
                            else if (mHubConnection.State == ConnectionState.Disconnected)
                            {
                                Signed = SignIn();
                            }
                        }
                    }
                    else
                    {
                        if (mHubConnection != null)
                        {
                            // The counter grows only while the state stays the same transitional
                            // value across ticks. Any StateChanged event resets it to 0.
                            if ((mHubConnection.State == ConnectionState.Connecting || mHubConnection.State == ConnectionState.Reconnecting)
                                && mSignalR_PreviousConnectionState == mHubConnection.State)
                            {
                                mSignalR_SameConnectionStateCount++;
                            }

                            mSignalR_PreviousConnectionState = mHubConnection.State;

                            // 61 ticks of 5 s is about 5 minutes stuck before the service stops
                            // itself and asks for a restart.
                            if (mSignalR_SameConnectionStateCount > 60)
                            {
                                mSignalR_SameConnectionStateCount = 0;
                                try
                                {
                                    Global.SystemLog.WriteEntry("SignlaR Blocked!", EventLogEntryType.Error);
                                    Stop();
                                }
                                finally
                                {
                                    // Raised in finally so the restart request still goes out even
                                    // if Stop throws.
                                    OnNeedRestart(this);
                                }
                            }
                        }

                        // Runs only on ticks where the portal is signed.
                        WorkOnBradarenEntities();
                    }
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("Exception Portal_SignIn: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
            finally
            {
                mTimer.Enabled = mEnabled;
            }
        }

        /// <summary>
        /// With the mode flag from Settings on, incoming documents go to one sync worker and
        /// outgoing ones to the other, and portal entities are refreshed on every tick even with
        /// empty queues. With it off, only incoming documents are passed on, to the archiving
        /// method. Outgoing documents are never enqueued in that mode anyway.
        /// </summary>
        private void WorkOnBradarenEntities()
        {
            try
            {
                if (mSettings.OracleActive())
                {
                    if (mDocumentiPassivi.Count > 0)
                    {
                        mSDP.AddBradarenEntities(mDocumentiPassivi);
                    }
                    if (mDocumentiAttivi.Count > 0)
                    {
                        mSDA.UpdateBradarenEntities(mDocumentiAttivi);
                    }
                    mSDP.UpdatePortalEntities();
                }
                else
                {
                    if (mDocumentiPassivi.Count > 0)
                    {
                        mSDP.ArchiviaDocumentiBradarenVecchio(mDocumentiPassivi);
                    }
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("Exception WorkOnBradarenEntities: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
        }

        /// <summary>
        /// Returns true only when the logon JSON reports success. Every exception path returns
        /// false and clears mSigned directly.
        /// </summary>
        private bool SignIn()
        {
            try
            {
                string host = mSettings.Host;
                bool oracle = mSettings.OracleActive();

                string version = modGenerale.VersioneCorrente;
                // The version goes into the query as Base64 of its UTF-8 bytes.
                version = Convert.ToBase64String(Encoding.UTF8.GetBytes(version));

                // The fresh GUID makes each logon URL unique so no cached reply is reused.
                string url = Uri.EscapeUriString($"{host}/Services/LoginService/Logon?Version={version}&Oracle={oracle}&_dc={Guid.NewGuid().ToString()}");
                // A new container through the property setter drops old cookies from every worker
                // before the logon response fills it.
                CookieContainer = new CookieContainer();
                HttpWebRequest wRequest = (HttpWebRequest)WebRequest.Create(url);
                wRequest.Timeout = 5000;
                wRequest.AllowWriteStreamBuffering = true;
                wRequest.CookieContainer = mCookieContainer;
                // Settings is handed the request before it is sent.
                mSettings.ScriviCredenziali(wRequest);

                // Lettura risposta
                MemoryStream inResponse = new MemoryStream();
                HttpWebResponse wResponse = (HttpWebResponse)wRequest.GetResponse();
                wResponse.GetResponseStream().CopyTo(inResponse);
                wResponse.Close();
                string buffer = new UTF8Encoding().GetString(inResponse.ToArray());
                JsonReturn jsonResponse = JsonConvert.DeserializeObject<JsonReturn>(buffer);
                if (jsonResponse.success)
                {
                    dynamic obj = JsonConvert.DeserializeObject(jsonResponse.model.ToString());
                    mSessionId = obj.SessionID.ToString();

                    // Starts the SignalR connection with the new session id without waiting for
                    // it. The 5-second timer later sees its state.
                    ConnectAsync(mSettings.Host, mSessionId);

                    Global.SystemLog.WriteEntry("GarriTro_Portal> Signed", EventLogEntryType.Information);

                    mCounter_UrlNotFound = 0;
                    mCounter_PortaleServizioDisconnesso = 0;

                    // When the logon model includes ZipXslFattura, it is Base64-decoded and
                    // extracted by SaveZipXslFattura.
                    if (obj.ZipXslFattura != null)
                    {
                        SaveZipXslFattura(Convert.FromBase64String(obj.ZipXslFattura.Value));
                    }
                }
                else
                {
                    // A failure with a model only raises OnNeedUpdate when NeedUpdate is true;
                    // other model contents are not logged. Only a failure without a model logs the
                    // server's message.
                    if (jsonResponse.model != null)
                    {
                        dynamic obj = JsonConvert.DeserializeObject(jsonResponse.model.ToString());
                        if (obj?.NeedUpdate != null && obj.NeedUpdate == true)
                        {
                            OnNeedUpdate(this);
                        }
                    }
                    else
                    {
                        Global.SystemLog.WriteEntry("Portal_SignIn unsuccess: " + jsonResponse.message, EventLogEntryType.Warning);
                    }
                }
                return jsonResponse.success;
            }
            catch (WebException wEx)
            {
                var response = wEx.Response as HttpWebResponse;
                // Connect failures, timeouts, HTTP 404 and HTTP 408 count as the server being
                // down; other web errors are logged every time.
                var serverDown = (wEx.Status == WebExceptionStatus.ConnectFailure || wEx.Status == WebExceptionStatus.Timeout) ||
                                    (response != null && (
                                                            response.StatusCode == HttpStatusCode.NotFound ||
                                                            response.StatusCode == HttpStatusCode.RequestTimeout
                                                         ));

                if (serverDown)
                {
                    // The 3 s pause stretches the retry cycle while the server is unreachable.
                    // Logging happens when the counter is 0. Once it has passed 50 it wraps to 0,
                    // so failures 1, 52, 103 and so on are logged.
                    Thread.Sleep(3000);
                    if (mCounter_UrlNotFound > 50) mCounter_UrlNotFound = 0;
                    if (mCounter_UrlNotFound == 0) Global.SystemLog.WriteEntry("WebException isServerDown Portal_SignIn: " + Funzioni.ErrorMessage(wEx), EventLogEntryType.Error);
                    mCounter_UrlNotFound += 1;
                }
                else
                {
                    Global.SystemLog.WriteEntry("WebException Portal_SignIn: " + Funzioni.ErrorMessage(wEx), EventLogEntryType.Error);
                }

                response?.Close();
                mSigned = false;
            }
            catch (Exception ex)
            {
                Global.SystemLog.WriteEntry("Exception Portal_SignIn: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
                mSigned = false;
            }
            return false;
        }

        #region "Signalr"

        private IHubProxy mHubProxy { get; set; }

        private HubConnection mHubConnection { get; set; }

        /// <summary>
        /// Any earlier connection is disposed and replaced. The query carries the session id, which
        /// ties the hub connection to the logon session.
        /// </summary>
        public void ConnectAsync(string Host, string SessionID)
        {
            string url = Uri.EscapeUriString(Host + "/signalr");
            string query = $"version=1.0&SessionID={SessionID}";

            if (mHubConnection != null)
            {
                mHubConnection.Dispose();
                mHubConnection = null;
            }

            mHubConnection = new HubConnection(url, query);
            mHubConnection.StateChanged += Connection_StateChanged;
            mHubConnection.Error += Connection_Error;

            mHubProxy = mHubConnection.CreateHubProxy("ServicesHub");
            // Handlers are registered on the proxy before Start so no server message is missed.
            // The outgoing-document handler is registered only when the mode flag is on.
            mHubProxy.On<List<DocumentoPassivo>>("syncDocumentiPassivi", hubDocumentiPassivi);
            mHubProxy.On<string, byte[]>("sendZip", hubSendZip);
            mHubProxy.On("replyPing", hubReplyPing);
            if (mSettings.OracleActive())
            {
                mHubProxy.On<List<SdiDocumentoAttivo>>("syncDocumentiAttivi", hubDocumentiAttivi);
            }

            try
            {
                // Start is not awaited. Asynchronous failures are logged by the faulted-only
                // continuation, and the catch below only sees an HttpRequestException thrown
                // synchronously.
                mHubConnection.Start().ContinueWith(t => Global.SystemLog.WriteEntry("Portal_ConnectAsync: Unable to connect to server: " + Funzioni.ErrorMessage(t.Exception.GetBaseException()), EventLogEntryType.Error), TaskContinuationOptions.OnlyOnFaulted);
            }
            catch (HttpRequestException)
            {
                Global.SystemLog.WriteEntry("Portal_ConnectAsync: Unable to connect to server: Start server before connecting clients.", EventLogEntryType.Error);
            }
        }

        /// <summary>
        /// The stuck-state counter is reset on every change, even while disabled.
        /// </summary>
        private void Connection_StateChanged(StateChange obj)
        {
            mSignalR_SameConnectionStateCount = 0;

            if (!mEnabled) return;

            Global.SystemLog.WriteEntry("GarriTro_Connection_StateChanged> From " + obj.OldState.ToString() + " To " + obj.NewState.ToString(), EventLogEntryType.Information);

            // Reconnecting, and a successful reconnect from it, are not passed to the workers.
            // They hear only of a fresh connect or a full disconnect.
            if (obj.NewState == ConnectionState.Reconnecting || (obj.OldState == ConnectionState.Reconnecting && obj.NewState == ConnectionState.Connected)) return;

            switch (obj.NewState)
            {
                case ConnectionState.Connected:
                    mSDA.SignalR_Connected();
                    mSDP.SignalR_Connected();
                    break;

                case ConnectionState.Disconnected:
                    // Clearing Signed here makes the next 5-second tick sign in again, since the
                    // hub is then Disconnected.
                    Signed = false;
                    mSDA.SignalR_Disconnected();
                    mSDP.SignalR_Disconnected();
                    break;
            }
        }

        /// <summary>
        /// Ignored after Stop. Otherwise the connection is torn down and the workers are told it is
        /// disconnected.
        /// </summary>
        private void Connection_Error(Exception ex)
        {
            if (mEnabled)
            {
                Global.SystemLog.WriteEntry("GarriTro_Connection_Error: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
                AbortSignalR();
            }
        }

        /// <summary>
        /// Requires a non-null hub connection. Workers are marked unsigned and disconnected before
        /// the hub is stopped.
        /// </summary>
        private void AbortSignalR()
        {
            Signed = false;
            mSDA.SignalR_Disconnected();
            mSDP.SignalR_Disconnected();
            mHubConnection.Stop();
        }

        /// <summary>
        /// Documents are queued only when the mode flag is on, matching the handler registration in
        /// ConnectAsync.
        /// </summary>
        private void hubDocumentiAttivi(List<SdiDocumentoAttivo> DocumentiAttivi)
        {
            if (mSettings.OracleActive())
            {
                foreach (SdiDocumentoAttivo item in DocumentiAttivi)
                {
                    mDocumentiAttivi.Enqueue(item);
                }
            }
        }

        private void hubDocumentiPassivi(List<DocumentoPassivo> DocumentiPassivi)
        {
            Global.SystemLog.WriteEntryOnlyToDebugWindow($"hubDocumentiPassivi> count: {DocumentiPassivi.Count}", EventLogEntryType.Information);
            foreach (DocumentoPassivo item in DocumentiPassivi)
            {
                mDocumentiPassivi.Enqueue(item);
            }
        }

        /// <summary>
        /// Extracts a zip pushed by the hub into the parent of the scan directory. For example,
        /// "C:\Data\Xml4Pdf" becomes "C:\Data". Folder structure inside the archive is flattened,
        /// and existing files are overwritten without notice.
        /// </summary>
        private void hubSendZip(string FileName, byte[] Bytes)
        {
            Global.SystemLog.WriteEntry("hubSendZip> File arrived: \"" + FileName + "\"", EventLogEntryType.Information);
            try
            {
                using (MemoryStream mStream = new MemoryStream(Bytes))
                {
                    // Replace removes every occurrence of "\Xml4Pdf" in the path, not only a
                    // trailing one.
                    string DirectoryExtract = mSettings.DirectoryScansione.Replace("\\Xml4Pdf", string.Empty);
                    using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(mStream))
                    {
                        zip.FlattenFoldersOnExtract = true;
                        zip.StatusMessageTextWriter = Console.Out;
                        zip.ExtractExistingFile = Ionic.Zip.ExtractExistingFileAction.OverwriteSilently;
                        zip.ExtractAll(DirectoryExtract);
                    }
                    Global.SystemLog.WriteEntry("hubSendZip> File extracted to : \"" + DirectoryExtract + "\"", EventLogEntryType.Information);
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("hubSendZip> Exception: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
        }

        /// <summary>
        /// Resetting the counter is what keeps PingSignalR from aborting the connection.
        /// </summary>
        private void hubReplyPing()
        {
            mSignalR_NoReplyPing = 0;
            Global.SystemLog.WriteEntryOnlyToDebugWindow("Reply to ping received.", EventLogEntryType.Information);
        }

        #endregion "Signalr"

        #region "Monitor"

        /// <summary>
        /// Posts a JSON status (signed flag, version, mode flag, machine name, scan directory and
        /// the upload worker's DirectoryNonTrovata) to the monitor. The portal host goes
        /// Base64-encoded in the query. Failures are only logged and never change the sign-in
        /// state.
        /// </summary>
        private void SendStatusToMonitor()
        {
            try
            {
                string host = new Uri(mSettings.Host).Host;
                string url = "https://monitor.brivirix.example/GarriTro/Update?Username=" + MonitorUsername + "&password=" + MonitorPassword + "&Host=" + Convert.ToBase64String(Encoding.UTF8.GetBytes(host));

                // The anonymous members take their JSON names from the expressions, so the first
                // and last are serialized as "mSigned" and "DirectoryNonTrovata".
                var stato = new
                {
                    mSigned,
                    PrirorioVersion = modGenerale.VersioneCorrente,
                    IsOracle = mSettings.OracleActive(),
                    PCName = System.Environment.MachineName,
                    BradarenDirectory = mSettings.DirectoryScansione,
                    mUD.DirectoryNonTrovata
                };

                string data = JsonConvert.SerializeObject(stato);

                using (var mStream = new MemoryStream(Encoding.UTF8.GetBytes(data)))
                {
                    HttpWebRequest wRequest = (HttpWebRequest)WebRequest.Create(url);
                    wRequest.Method = "POST";
                    wRequest.ContentLength = mStream.Length;

                    wRequest.AllowWriteStreamBuffering = true;

                    // Create Stream object.
                    var mRqst = wRequest.GetRequestStream();

                    // Write content to the stream.
                    mRqst.Write(mStream.ToArray(), 0, (int)mStream.Length);

                    // Close stream.
                    mRqst.Close();

                    // Lettura risposta
                    using (HttpWebResponse wResponse = (HttpWebResponse)wRequest.GetResponse())
                    {
                        // A response with no declared length (ContentLength -1) or an empty body
                        // is not read at all.
                        int len = Convert.ToInt32(wResponse.ContentLength);
                        if (len > 0)
                        {
                            MemoryStream inResponse = new MemoryStream();
                            wResponse.GetResponseStream().CopyTo(inResponse);

                            // leggo la stringa di ritorno contenente il jsonResult
                            string buffer = new UTF8Encoding().GetString(inResponse.ToArray());
                            JsonReturn jsonResponse = JsonConvert.DeserializeObject<JsonReturn>(buffer);

                            if (!jsonResponse.success)
                            {
                                Global.SystemLog.WriteEntryOnlyToDebugWindow("SendStatusToMonitor> Unable to update monitor for " + host + " portal.", EventLogEntryType.Warning);
                            }
                            else
                            {
                                Global.SystemLog.WriteEntryOnlyToDebugWindow("SendStatusToMonitor> portal " + host + " updated.", EventLogEntryType.Information);
                            }
                        }
                    }
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("SendStatusToMonitor> Exception: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
        }

        #endregion "Monitor"

        /// <summary>
        /// Any outcome other than a successful reply with content clears Signed: an empty or
        /// unknown-length body, success false, or any exception. The 5-second timer then signs in
        /// again.
        /// </summary>
        private void VerifySession()
        {
            HttpWebResponse wResponse = null;
            try
            {
                string url = mSettings.Host + "/Services/LoginService/SessionIsValid";
                HttpWebRequest wRequest = (HttpWebRequest)WebRequest.Create(url);
                wRequest.AllowWriteStreamBuffering = true;
                wRequest.CookieContainer = mCookieContainer;
                wResponse = (HttpWebResponse)wRequest.GetResponse();
                int len = Convert.ToInt32(wResponse.ContentLength);
                if (len > 0)
                {
                    MemoryStream inResponse = new MemoryStream();
                    wResponse.GetResponseStream().CopyTo(inResponse);
                    string buffer = new UTF8Encoding().GetString(inResponse.ToArray());
                    JsonReturn jsonResponse = JsonConvert.DeserializeObject<JsonReturn>(buffer);
                    if (!jsonResponse.success)
                    {
                        Signed = false;
                    }
                    else
                    {
                        dynamic obj = JsonConvert.DeserializeObject(jsonResponse.model.ToString());
                        // A missing Portale_ServizioConnesso counts as disconnected.
                        bool result = obj?.Portale_ServizioConnesso != null && obj.Portale_ServizioConnesso == true;
                        if (!result)
                        {
                            mCounter_PortaleServizioDisconnesso += 1;
                        }
                        else
                        {
                            mCounter_PortaleServizioDisconnesso = 0;
                        }
                        // The limit is nine minutes divided by the monitor interval. On the first
                        // call the interval is still 20000 ms, giving 27. From then on it is
                        // 180000 ms, giving 3, so the fourth consecutive disconnected report
                        // clears Signed.
                        if (mCounter_PortaleServizioDisconnesso > TimeSpan.FromMinutes(9).TotalMilliseconds / mTimerMonitor.Interval)
                        {
                            Signed = false;
                            Global.SystemLog.WriteEntryOnlyToDebugWindow("VerifySession> Portale servizio disconnesso per olre 9 minuti ma la sessione risulta sempre attiva.", EventLogEntryType.Information);
                        }
                    }
                }
                else
                {
                    Signed = false;
                }
            }
            catch
            {
                Signed = false;
            }
            finally
            {
                wResponse?.Close();
            }
        }

        /// <summary>
        /// Pings go out only on a connected hub. With no reply, ticks one and two send a ping and
        /// tick three aborts, about six minutes at the 3-minute interval. Invoke's task is not
        /// awaited.
        /// </summary>
        private void PingSignalR()
        {
            try
            {
                if (mHubConnection != null && mHubConnection.State == ConnectionState.Connected)
                {
                    mSignalR_NoReplyPing += 1;
                    if (mSignalR_NoReplyPing < 3)
                    {
                        Global.SystemLog.WriteEntryOnlyToDebugWindow($"Sending ping ...", EventLogEntryType.Information);
                        mHubProxy.Invoke("Ping", new Uri(mSettings.Host).Host, mSessionId);
                    }
                    else
                    {
                        Global.SystemLog.WriteEntryOnlyToDebugWindow("Ping timout", EventLogEntryType.Warning);
                        AbortSignalR();
                    }
                }
            }
            catch (Exception ex)
            {
                Global.SystemLog.WriteEntry("PingSignalR> Exception: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
                try
                {
                    // Aborting is attempted again after any ping error. Its own failure is logged
                    // separately so the monitor handler still finishes.
                    AbortSignalR();
                }
                catch (Exception EX)
                {
                    Global.SystemLog.WriteEntry("PingSignalR_AbortSignalR> Exception: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
                }
            }
        }

        /// <summary>
        /// When a command is configured, the Windows NET command runs hidden with those arguments
        /// and is waited on, so whatever it sets up is in place before extraction. Extraction then
        /// follows the same rules as hubSendZip.
        /// </summary>
        private void SaveZipXslFattura(byte[] Bytes)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(mSettings.ComandoNetUse))
                {
                    Process p = new Process();
                    ProcessStartInfo psi = new ProcessStartInfo();
                    psi.WindowStyle = ProcessWindowStyle.Hidden;
                    psi.FileName = "NET";
                    psi.Arguments = mSettings.ComandoNetUse;
                    p.StartInfo = psi;
                    p.Start();
                    p.WaitForExit();
                }

                using (MemoryStream mStream = new MemoryStream(Bytes))
                {
                    string DirectoryExtract = mSettings.DirectoryScansione.Replace("\\Xml4Pdf", string.Empty);
                    using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(mStream))
                    {
                        zip.FlattenFoldersOnExtract = true;
                        zip.StatusMessageTextWriter = Console.Out;
                        zip.ExtractExistingFile = Ionic.Zip.ExtractExistingFileAction.OverwriteSilently;
                        zip.ExtractAll(DirectoryExtract);
                    }
                    Global.SystemLog.WriteEntryOnlyToDebugWindow("Invoice stylesheet extracted to : \"" + DirectoryExtract + "\"", EventLogEntryType.Information);
                }
            }
            catch (Exception EX)
            {
                Global.SystemLog.WriteEntry("SalvaXslFattura> Exception: " + Funzioni.ErrorMessage(EX), EventLogEntryType.Error);
            }
        }
    }
}
