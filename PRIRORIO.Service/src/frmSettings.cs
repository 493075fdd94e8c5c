/*
 * Lets the user set up and control the GarriTro service. The constructor hides the Bradaren tab
 * and fills the text boxes from a shared Settings instance. Login sends the credentials to the
 * portal's Verify endpoint, and only a successful check saves them and brings the Bradaren tab
 * back. That tab saves the Oracle connection, scan directory and net.exe arguments, and can test
 * the connection. Menu items install, uninstall, start and stop the Windows service, and hidden
 * debug buttons run a Portal inside this process.
 */
using PRIRORIO.BradarenModels;
using PRIRORIO.Service.Code;
using PRIRORIO.Service.Models;
using Newtonsoft.Json;
using System;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text;
using System.Windows.Forms;

namespace PRIRORIO.Service
{
    public partial class frmSettings : Form
    {
        /// <summary>
        /// Win32 edit-control message that sets the grey cue text shown while the box is empty.
        /// </summary>
        private const int EM_SETCUEBANNER = 0x1501;

        /// <summary>
        /// One container is reused by every Verify request, so cookies from one login attempt are
        /// sent on the next.
        /// </summary>
        CookieContainer mCookieContainer = new CookieContainer();

        /// <summary>
        /// Read by the constructor and written by both save handlers; Save persists every field,
        /// including values typed on the other tab.
        /// </summary>
        private Settings mSettings;
        /// <summary>
        /// Set only by the debug Start button and cleared by Stop.
        /// </summary>
        private Portal mPortal;

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern int SendMessage(IntPtr hWnd, int msg, int wParam, [MarshalAs(UnmanagedType.LPWStr)] string lParam);

        public frmSettings()
        {
            InitializeComponent();

            // Removed until a login succeeds; btnSalvaLogin_Click adds it back.
            tabControl.Controls.Remove(this.tabBradaren);

            mSettings = new Settings();
            // Reading Handle creates the native control, which SendMessage needs. The cue text
            // shows only if the Host setting assigned next is empty.
            SendMessage(txtHost.Handle, EM_SETCUEBANNER, 0, "tuonome.portale.example");

            txtHost.Text = mSettings.Host;
            txtUsername.Text = mSettings.User;

            txtConnessioneOracle.Text = mSettings.ConnessioneOracle;
            txtDirectoryScansione.Text = mSettings.DirectoryScansione;
            txtComandoNetUse.Text = mSettings.ComandoNetUse;

            // The password is stored encrypted and is decrypted only to fill the box.
            txtPassword.Text = Encryption.DecryptString(mSettings.Password);
        }

        #region EVENT

        private void frmSettings_Load(object sender, EventArgs e)
        {
            Text += string.Format(" [{0}]", Assembly.GetExecutingAssembly().GetName().Version);
        }

        private void btnLoadConfig_Click(object sender, EventArgs e)
        {
            // Each attempt hides the tab and disables Save again, so a failed login leaves the
            // Bradaren settings unreachable.
            tabControl.Controls.Remove(this.tabBradaren);

            btnSalvaLogin.Enabled = false;

            HttpWebResponse response = null;
            try
            {
                // These values change mSettings in memory before ScriviCredenziali is handed the
                // request. They are written to disk only by a later Save.
                mSettings.Host = txtHost.Text;
                mSettings.User = txtUsername.Text;
                mSettings.Password = Encryption.EncryptString(txtPassword.Text);

                var url = mSettings.Host + "/Services/LoginService/Verify";

                HttpWebRequest request = WebRequest.Create(url) as HttpWebRequest;
                request.AllowWriteStreamBuffering = true;
                request.CookieContainer = mCookieContainer;
                mSettings.ScriviCredenziali(request);

                response = (HttpWebResponse)request.GetResponse();

                // ContentLength is -1 when the server sends no length, so such a reply is treated
                // as a connection error.
                int contentLength = Convert.ToInt32(response.ContentLength);
                if (contentLength > 0)
                {
                    var memoryStream = new MemoryStream();
                    response.GetResponseStream().CopyTo(memoryStream);

                    string data = new UTF8Encoding().GetString(memoryStream.ToArray());

                    var result = JsonConvert.DeserializeObject<JsonReturn>(data);
                    if (result.success)
                    {
                        btnSalvaLogin.Enabled = true;

                        // Calls the save handler directly, so a good login is saved and the
                        // Bradaren tab opens without another click.
                        btnSalvaLogin_Click(sender, e);
                    }
                    else
                    {
                        MessageBox.Show("Nome utente e/o password errati", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
                else
                {
                    MessageBox.Show("Errore di connessione", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            finally
            {
                // GetResponse throws on HTTP error statuses, which leaves response null, hence the
                // null-conditional close.
                response?.Close();
            }
        }

        private void btnSaveConfig_Click(object sender, EventArgs e)
        {
            try
            {
                mSettings.ConnessioneOracle = txtConnessioneOracle.Text;
                mSettings.DirectoryScansione = txtDirectoryScansione.Text;
                mSettings.ComandoNetUse = txtComandoNetUse.Text;

                mSettings.Save();

                MessageBox.Show("Fatto", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        private void dgwStampanti_DataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            e.Cancel = true;
        }
        
        #endregion

        private void btnDebugStart_Click(object sender, EventArgs e)
        {
            // Runs the portal inside the UI process with a null argument. Both debug buttons are
            // hidden in the designer.
            mPortal = new Portal();
            mPortal.Start(null);
        }

        public void btnDebugStop_Click(object sender, EventArgs e)
        {
            mPortal?.Stop();
            mPortal = null;
        }

        #region MENU

        private void tsmServiceInstall_Click(object sender, EventArgs e)
        {
            try
            {
                // Runs the installers contained in this executable. The uninstall handler passes
                // "/u" first.
                ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location });
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        private void tsmServiceUninstall_Click(object sender, EventArgs e)
        {
            try
            {
                ManagedInstallerClass.InstallHelper(new string[] { "/u", Assembly.GetExecutingAssembly().Location });
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        private void tsmInformazioni_Click(object sender, EventArgs e)
        {
            var frm = new frmAbout();
            frm.ShowDialog(this);
        }

        private void tsmServiceStart_Click(object sender, EventArgs e)
        {
            try
            {
                // The name must match the name the service is installed under.
                using (var serviceController = new ServiceController("GarriTro"))
                if (serviceController != null)
                {
                    serviceController.Start();
                    // Waits up to 12 × 1000 ms = 12 s. If the status is not reached in time,
                    // WaitForStatus throws and the catch shows the message.
                    serviceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMilliseconds(12 * 1000));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        private void tsmServiceStop_Click(object sender, EventArgs e)
        {
            try
            {
                using (var serviceController = new ServiceController("GarriTro"))
                if (serviceController != null)
                {
                    serviceController.Stop();
                    serviceController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMilliseconds(12 * 1000));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        private void tsmOpenFolder_Click(object sender, EventArgs e)
        {
            // Combines the common application data folder with "GarriTro". Process.Start opens
            // that folder in the shell.
            var path = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\GarriTro";
            Process.Start(path);
        }

        #endregion

        #region LOGIN

        private void btnSalvaLogin_Click(object sender, EventArgs e)
        {
            mSettings.Host = txtHost.Text;
            mSettings.User = txtUsername.Text;
            mSettings.Password = Encryption.EncryptString(txtPassword.Text);

            mSettings.Save();

            // A count of 1 means only the Login tab is present, so clicking Save again does not
            // add the tab twice.
            if (tabControl.Controls.Count == 1)
            {
                tabControl.Controls.Add(this.tabBradaren);
            }

            tabControl.SelectedTab = tabBradaren;
        }

        #endregion

        private void btnTestOracle_Click(object sender, EventArgs e)
        {
            try
            {
                // Uses the text box value rather than the saved setting, so a connection string
                // can be tested before it is saved.
                using (var dbContext = new OracleBradarenEntities(txtConnessioneOracle.Text))
                {
                    int nRecord = dbContext.Test();
                    MessageBox.Show(string.Format("Numero record da elaborare: {0}", nRecord), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(Funzioni.ErrorMessage(ex), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }
    }
}
