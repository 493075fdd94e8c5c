namespace PRIRORIO.Service
{
    partial class frmSettings
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSettings));
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabLogin = new System.Windows.Forms.TabPage();
            this.btnSalvaLogin = new System.Windows.Forms.Button();
            this.btnLoadConfig = new System.Windows.Forms.Button();
            this.lblPassword = new System.Windows.Forms.Label();
            this.lblUsername = new System.Windows.Forms.Label();
            this.lblHost = new System.Windows.Forms.Label();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.txtHost = new System.Windows.Forms.TextBox();
            this.tabBradaren = new System.Windows.Forms.TabPage();
            this.pnlPortale = new System.Windows.Forms.Panel();
            this.lblComandoNetUse = new System.Windows.Forms.Label();
            this.txtComandoNetUse = new System.Windows.Forms.TextBox();
            this.btnTestOracle = new System.Windows.Forms.Button();
            this.lblDirectoryScansione = new System.Windows.Forms.Label();
            this.txtDirectoryScansione = new System.Windows.Forms.TextBox();
            this.lblConnessioneBradaren = new System.Windows.Forms.Label();
            this.txtConnessioneOracle = new System.Windows.Forms.TextBox();
            this.btnDebugStop = new System.Windows.Forms.Button();
            this.btnDebugStart = new System.Windows.Forms.Button();
            this.btnSaveConfig = new System.Windows.Forms.Button();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.tsmService = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmServiceInstall = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmServiceUninstall = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmServiceStart = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmServiceStop = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmOpenFolder = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmInformazioni = new System.Windows.Forms.ToolStripMenuItem();
            this.tabControl.SuspendLayout();
            this.tabLogin.SuspendLayout();
            this.tabBradaren.SuspendLayout();
            this.pnlPortale.SuspendLayout();
            this.menuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl
            // 
            this.tabControl.Controls.Add(this.tabLogin);
            this.tabControl.Controls.Add(this.tabBradaren);
            this.tabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabControl.Location = new System.Drawing.Point(0, 24);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(549, 345);
            this.tabControl.TabIndex = 0;
            // 
            // tabLogin
            // 
            this.tabLogin.Controls.Add(this.btnSalvaLogin);
            this.tabLogin.Controls.Add(this.btnLoadConfig);
            this.tabLogin.Controls.Add(this.lblPassword);
            this.tabLogin.Controls.Add(this.lblUsername);
            this.tabLogin.Controls.Add(this.lblHost);
            this.tabLogin.Controls.Add(this.txtPassword);
            this.tabLogin.Controls.Add(this.txtUsername);
            this.tabLogin.Controls.Add(this.txtHost);
            this.tabLogin.Location = new System.Drawing.Point(4, 22);
            this.tabLogin.Name = "tabLogin";
            this.tabLogin.Padding = new System.Windows.Forms.Padding(3);
            this.tabLogin.Size = new System.Drawing.Size(541, 319);
            this.tabLogin.TabIndex = 3;
            this.tabLogin.Text = "Login";
            this.tabLogin.UseVisualStyleBackColor = true;
            // 
            // btnSalvaLogin
            // 
            this.btnSalvaLogin.Enabled = false;
            this.btnSalvaLogin.Location = new System.Drawing.Point(466, 277);
            this.btnSalvaLogin.Name = "btnSalvaLogin";
            this.btnSalvaLogin.Size = new System.Drawing.Size(69, 36);
            this.btnSalvaLogin.TabIndex = 72;
            this.btnSalvaLogin.Text = "Salva";
            this.btnSalvaLogin.UseVisualStyleBackColor = true;
            this.btnSalvaLogin.Click += new System.EventHandler(this.btnSalvaLogin_Click);
            // 
            // btnLoadConfig
            // 
            this.btnLoadConfig.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnLoadConfig.Location = new System.Drawing.Point(6, 277);
            this.btnLoadConfig.Name = "btnLoadConfig";
            this.btnLoadConfig.Size = new System.Drawing.Size(69, 36);
            this.btnLoadConfig.TabIndex = 3;
            this.btnLoadConfig.Text = "Login";
            this.btnLoadConfig.UseVisualStyleBackColor = true;
            this.btnLoadConfig.Click += new System.EventHandler(this.btnLoadConfig_Click);
            // 
            // lblPassword
            // 
            this.lblPassword.AutoSize = true;
            this.lblPassword.Location = new System.Drawing.Point(6, 99);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(53, 13);
            this.lblPassword.TabIndex = 71;
            this.lblPassword.Text = "Password";
            // 
            // lblUsername
            // 
            this.lblUsername.AutoSize = true;
            this.lblUsername.Location = new System.Drawing.Point(6, 51);
            this.lblUsername.Name = "lblUsername";
            this.lblUsername.Size = new System.Drawing.Size(55, 13);
            this.lblUsername.TabIndex = 70;
            this.lblUsername.Text = "Username";
            // 
            // lblHost
            // 
            this.lblHost.AutoSize = true;
            this.lblHost.Location = new System.Drawing.Point(6, 3);
            this.lblHost.Name = "lblHost";
            this.lblHost.Size = new System.Drawing.Size(55, 13);
            this.lblHost.TabIndex = 69;
            this.lblHost.Text = "Url portale";
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(6, 115);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(527, 20);
            this.txtPassword.TabIndex = 2;
            this.txtPassword.UseSystemPasswordChar = true;
            // 
            // txtUsername
            // 
            this.txtUsername.Location = new System.Drawing.Point(6, 67);
            this.txtUsername.Name = "txtUsername";
            this.txtUsername.Size = new System.Drawing.Size(527, 20);
            this.txtUsername.TabIndex = 1;
            // 
            // txtHost
            // 
            this.txtHost.Location = new System.Drawing.Point(6, 19);
            this.txtHost.Name = "txtHost";
            this.txtHost.Size = new System.Drawing.Size(527, 20);
            this.txtHost.TabIndex = 0;
            this.txtHost.Text = "[tuonome].portale.example";
            // 
            // tabBradaren
            // 
            this.tabBradaren.Controls.Add(this.pnlPortale);
            this.tabBradaren.Controls.Add(this.btnDebugStop);
            this.tabBradaren.Controls.Add(this.btnDebugStart);
            this.tabBradaren.Controls.Add(this.btnSaveConfig);
            this.tabBradaren.Location = new System.Drawing.Point(4, 22);
            this.tabBradaren.Name = "tabBradaren";
            this.tabBradaren.Padding = new System.Windows.Forms.Padding(3);
            this.tabBradaren.Size = new System.Drawing.Size(541, 319);
            this.tabBradaren.TabIndex = 0;
            this.tabBradaren.Text = "Bradaren";
            this.tabBradaren.UseVisualStyleBackColor = true;
            // 
            // pnlPortale
            // 
            this.pnlPortale.AutoScroll = true;
            this.pnlPortale.AutoScrollMinSize = new System.Drawing.Size(0, 266);
            this.pnlPortale.Controls.Add(this.lblComandoNetUse);
            this.pnlPortale.Controls.Add(this.txtComandoNetUse);
            this.pnlPortale.Controls.Add(this.btnTestOracle);
            this.pnlPortale.Controls.Add(this.lblDirectoryScansione);
            this.pnlPortale.Controls.Add(this.txtDirectoryScansione);
            this.pnlPortale.Controls.Add(this.lblConnessioneBradaren);
            this.pnlPortale.Controls.Add(this.txtConnessioneOracle);
            this.pnlPortale.Location = new System.Drawing.Point(0, 0);
            this.pnlPortale.Name = "pnlPortale";
            this.pnlPortale.Size = new System.Drawing.Size(538, 266);
            this.pnlPortale.TabIndex = 52;
            // 
            // lblComandoNetUse
            // 
            this.lblComandoNetUse.AutoSize = true;
            this.lblComandoNetUse.Location = new System.Drawing.Point(8, 101);
            this.lblComandoNetUse.Name = "lblComandoNetUse";
            this.lblComandoNetUse.Size = new System.Drawing.Size(149, 13);
            this.lblComandoNetUse.TabIndex = 22;
            this.lblComandoNetUse.Text = "Argomenti comando \"net.exe\"";
            // 
            // txtComandoNetUse
            // 
            this.txtComandoNetUse.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.txtComandoNetUse.Location = new System.Drawing.Point(8, 117);
            this.txtComandoNetUse.Name = "txtComandoNetUse";
            this.txtComandoNetUse.Size = new System.Drawing.Size(426, 20);
            this.txtComandoNetUse.TabIndex = 21;
            // 
            // btnTestOracle
            // 
            this.btnTestOracle.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnTestOracle.Location = new System.Drawing.Point(449, 3);
            this.btnTestOracle.Name = "btnTestOracle";
            this.btnTestOracle.Size = new System.Drawing.Size(69, 36);
            this.btnTestOracle.TabIndex = 20;
            this.btnTestOracle.Text = "Verifica";
            this.btnTestOracle.UseVisualStyleBackColor = true;
            this.btnTestOracle.Click += new System.EventHandler(this.btnTestOracle_Click);
            // 
            // lblDirectoryScansione
            // 
            this.lblDirectoryScansione.AutoSize = true;
            this.lblDirectoryScansione.Location = new System.Drawing.Point(8, 52);
            this.lblDirectoryScansione.Name = "lblDirectoryScansione";
            this.lblDirectoryScansione.Size = new System.Drawing.Size(137, 13);
            this.lblDirectoryScansione.TabIndex = 19;
            this.lblDirectoryScansione.Text = "Directory scansione file .xml";
            // 
            // txtDirectoryScansione
            // 
            this.txtDirectoryScansione.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDirectoryScansione.Location = new System.Drawing.Point(8, 68);
            this.txtDirectoryScansione.Name = "txtDirectoryScansione";
            this.txtDirectoryScansione.Size = new System.Drawing.Size(426, 20);
            this.txtDirectoryScansione.TabIndex = 18;
            // 
            // lblConnessioneBradaren
            // 
            this.lblConnessioneBradaren.AutoSize = true;
            this.lblConnessioneBradaren.Location = new System.Drawing.Point(8, 3);
            this.lblConnessioneBradaren.Name = "lblConnessioneBradaren";
            this.lblConnessioneBradaren.Size = new System.Drawing.Size(228, 13);
            this.lblConnessioneBradaren.TabIndex = 17;
            this.lblConnessioneBradaren.Text = "Stringa di connessione database Oracle Bradaren";
            // 
            // txtConnessioneOracle
            // 
            this.txtConnessioneOracle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.txtConnessioneOracle.Location = new System.Drawing.Point(8, 19);
            this.txtConnessioneOracle.Name = "txtConnessioneOracle";
            this.txtConnessioneOracle.Size = new System.Drawing.Size(426, 20);
            this.txtConnessioneOracle.TabIndex = 16;
            // 
            // btnDebugStop
            // 
            this.btnDebugStop.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnDebugStop.Location = new System.Drawing.Point(343, 275);
            this.btnDebugStop.Name = "btnDebugStop";
            this.btnDebugStop.Size = new System.Drawing.Size(69, 38);
            this.btnDebugStop.TabIndex = 50;
            this.btnDebugStop.Text = "Stop";
            this.btnDebugStop.UseVisualStyleBackColor = true;
            this.btnDebugStop.Visible = false;
            this.btnDebugStop.Click += new System.EventHandler(this.btnDebugStop_Click);
            // 
            // btnDebugStart
            // 
            this.btnDebugStart.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnDebugStart.Location = new System.Drawing.Point(268, 275);
            this.btnDebugStart.Name = "btnDebugStart";
            this.btnDebugStart.Size = new System.Drawing.Size(69, 38);
            this.btnDebugStart.TabIndex = 42;
            this.btnDebugStart.Text = "Start";
            this.btnDebugStart.UseVisualStyleBackColor = true;
            this.btnDebugStart.Visible = false;
            this.btnDebugStart.Click += new System.EventHandler(this.btnDebugStart_Click);
            // 
            // btnSaveConfig
            // 
            this.btnSaveConfig.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btnSaveConfig.Location = new System.Drawing.Point(466, 277);
            this.btnSaveConfig.Name = "btnSaveConfig";
            this.btnSaveConfig.Size = new System.Drawing.Size(69, 36);
            this.btnSaveConfig.TabIndex = 28;
            this.btnSaveConfig.Text = "Salva";
            this.btnSaveConfig.UseVisualStyleBackColor = true;
            this.btnSaveConfig.Click += new System.EventHandler(this.btnSaveConfig_Click);
            // 
            // menuStrip1
            // 
            this.menuStrip1.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmService,
            this.toolStripMenuItem1});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(549, 24);
            this.menuStrip1.TabIndex = 1;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // tsmService
            // 
            this.tsmService.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmServiceInstall,
            this.tsmServiceUninstall,
            this.toolStripSeparator1,
            this.tsmServiceStart,
            this.tsmServiceStop,
            this.toolStripSeparator2,
            this.tsmOpenFolder});
            this.tsmService.Name = "tsmService";
            this.tsmService.Size = new System.Drawing.Size(59, 20);
            this.tsmService.Text = "Servizio";
            // 
            // tsmServiceInstall
            // 
            this.tsmServiceInstall.Name = "tsmServiceInstall";
            this.tsmServiceInstall.Size = new System.Drawing.Size(180, 22);
            this.tsmServiceInstall.Text = "Installa";
            this.tsmServiceInstall.Visible = false;
            this.tsmServiceInstall.Click += new System.EventHandler(this.tsmServiceInstall_Click);
            // 
            // tsmServiceUninstall
            // 
            this.tsmServiceUninstall.Name = "tsmServiceUninstall";
            this.tsmServiceUninstall.Size = new System.Drawing.Size(180, 22);
            this.tsmServiceUninstall.Text = "Disinstalla";
            this.tsmServiceUninstall.Visible = false;
            this.tsmServiceUninstall.Click += new System.EventHandler(this.tsmServiceUninstall_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(177, 6);
            this.toolStripSeparator1.Visible = false;
            // 
            // tsmServiceStart
            // 
            this.tsmServiceStart.Name = "tsmServiceStart";
            this.tsmServiceStart.Size = new System.Drawing.Size(180, 22);
            this.tsmServiceStart.Text = "Avvia";
            this.tsmServiceStart.Visible = false;
            this.tsmServiceStart.Click += new System.EventHandler(this.tsmServiceStart_Click);
            // 
            // tsmServiceStop
            // 
            this.tsmServiceStop.Name = "tsmServiceStop";
            this.tsmServiceStop.Size = new System.Drawing.Size(180, 22);
            this.tsmServiceStop.Text = "Arresta";
            this.tsmServiceStop.Visible = false;
            this.tsmServiceStop.Click += new System.EventHandler(this.tsmServiceStop_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(177, 6);
            this.toolStripSeparator2.Visible = false;
            // 
            // tsmOpenFolder
            // 
            this.tsmOpenFolder.Name = "tsmOpenFolder";
            this.tsmOpenFolder.Size = new System.Drawing.Size(180, 22);
            this.tsmOpenFolder.Text = "Apri Percorso";
            this.tsmOpenFolder.Click += new System.EventHandler(this.tsmOpenFolder_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmInformazioni});
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(24, 20);
            this.toolStripMenuItem1.Text = "?";
            // 
            // tsmInformazioni
            // 
            this.tsmInformazioni.Name = "tsmInformazioni";
            this.tsmInformazioni.Size = new System.Drawing.Size(168, 22);
            this.tsmInformazioni.Text = "Informazioni su ...";
            this.tsmInformazioni.Click += new System.EventHandler(this.tsmInformazioni_Click);
            // 
            // frmSettings
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(549, 369);
            this.Controls.Add(this.tabControl);
            this.Controls.Add(this.menuStrip1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStrip1;
            this.MaximizeBox = false;
            this.MinimumSize = new System.Drawing.Size(560, 328);
            this.Name = "frmSettings";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "GarriTro - Configurazione";
            this.Load += new System.EventHandler(this.frmSettings_Load);
            this.tabControl.ResumeLayout(false);
            this.tabLogin.ResumeLayout(false);
            this.tabLogin.PerformLayout();
            this.tabBradaren.ResumeLayout(false);
            this.pnlPortale.ResumeLayout(false);
            this.pnlPortale.PerformLayout();
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem tsmService;
        private System.Windows.Forms.ToolStripMenuItem tsmServiceInstall;
        private System.Windows.Forms.ToolStripMenuItem tsmServiceUninstall;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem tsmServiceStart;
        private System.Windows.Forms.ToolStripMenuItem tsmServiceStop;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripMenuItem tsmOpenFolder;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem tsmInformazioni;
        private System.Windows.Forms.TabPage tabLogin;
        private System.Windows.Forms.Label lblPassword;
        private System.Windows.Forms.Label lblUsername;
        private System.Windows.Forms.Label lblHost;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.TextBox txtUsername;
        private System.Windows.Forms.TextBox txtHost;
        private System.Windows.Forms.Button btnLoadConfig;
        private System.Windows.Forms.Button btnSalvaLogin;
        private System.Windows.Forms.TabPage tabBradaren;
        private System.Windows.Forms.Button btnSaveConfig;
        private System.Windows.Forms.Panel pnlPortale;
        private System.Windows.Forms.Label lblConnessioneBradaren;
        private System.Windows.Forms.TextBox txtConnessioneOracle;
        private System.Windows.Forms.Label lblDirectoryScansione;
        private System.Windows.Forms.TextBox txtDirectoryScansione;
        private System.Windows.Forms.Button btnTestOracle;
        private System.Windows.Forms.Button btnDebugStop;
        private System.Windows.Forms.Button btnDebugStart;
        private System.Windows.Forms.Label lblComandoNetUse;
        private System.Windows.Forms.TextBox txtComandoNetUse;
    }
}
