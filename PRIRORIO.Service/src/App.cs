/*
 * Runs the WinForms side as a single instance with visual styles, ending when the main form
 * closes. A second launch is passed to the running instance, which logs it and shows an error box.
 */
using Microsoft.VisualBasic.ApplicationServices;
using System.Linq;
using System.Windows.Forms;
using System;
using static PRIRORIO.Service.Code.Global;
using System.Diagnostics;

namespace PRIRORIO.Service
{
	class App : WindowsFormsApplicationBase
	{
		public App()
		{
            IsSingleInstance = true;
			EnableVisualStyles = true;
			ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses;
		}

		protected override void OnCreateMainForm()
		{
			SystemLog.WriteEntry("GarriTro OnCreateMainForm", EventLogEntryType.Information);
			// Any argument containing /config, in any letter case, opens the settings form;
			// otherwise the debug form opens.
			if (this.CommandLineArgs.Any(m => m.ToLowerInvariant().Contains("/config")))
				MainForm = new frmSettings();
			else
			{
                SystemLog.WriteEntry("GarriTro new frmDebug()", EventLogEntryType.Information);
                MainForm = new frmDebug();
			}
		}

		protected override void OnStartupNextInstance(StartupNextInstanceEventArgs eventArgs)
		{
			SystemLog.WriteEntry("GarriTro OnStartupNextInstance", EventLogEntryType.Information);
			base.OnStartupNextInstance(eventArgs);
			MessageBox.Show("An attempt to launch another instance of this app was made", Application.ProductName,
							MessageBoxButtons.OK, MessageBoxIcon.Error);
		}
	}
}
