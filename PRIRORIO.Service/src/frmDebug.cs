/*
 * Runs a Portal engine while the window is open and copies each line written to Global.SystemLog
 * into a list box. The log subscription is made in the constructor and removed on closing; the
 * engine starts on Load and is stopped on closing. Update requests open the WebUpdate window on
 * the UI thread; restart requests create a new Portal in mPortal.
 */
using PRIRORIO.Service.Code;
using PRIRORIO.Service.Models;
using PRIRORIO.WebUpdate;
using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace PRIRORIO.Service
{
	/// <summary>
	/// The window of a start without /config: it runs the archiving engine while it is open and
	/// shows the log.
	/// </summary>
	public class frmDebug : Form
	{
		private readonly ListBox lstLog = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };
		private Portal mPortal;
		private frmWebUpdate mWebUpdate;

		public frmDebug()
		{
			Text = Application.ProductName + " - Debug";
			Width = 900;
			Height = 500;
			Controls.Add(lstLog);
			Global.SystemLog.OnWriteEntry += SystemLog_OnWriteEntry;
			Load += frmDebug_Load;
			FormClosing += frmDebug_FormClosing;
		}

		private void SystemLog_OnWriteEntry(string Line)
		{
			// BeginInvoke needs a window handle, so entries logged before the handle exists are
			// not shown; the add is marshalled to the UI thread and scrolls to the newest line.
			if (!IsHandleCreated) return;
			BeginInvoke(new Action(() =>
			{
				lstLog.Items.Add(Line);
				lstLog.TopIndex = lstLog.Items.Count - 1;
			}));
		}

		private void frmDebug_Load(object sender, EventArgs e)
		{
			StartPortal();
		}

		private void StartPortal()
		{
			mPortal = new Portal();
			mPortal.OnNeedUpdate += Portal_OnNeedUpdate;
			mPortal.OnNeedRestart += Portal_OnNeedRestart;
			mPortal.Start(null);
		}

		private void Portal_OnNeedUpdate(object sender)
		{
			BeginInvoke(new Action(() =>
			{
				// The check runs on the UI thread, so repeated update requests while the update
				// window is visible open only one window.
				if (mWebUpdate != null && mWebUpdate.Visible) return;
				Global.SystemLog.WriteEntry("GarriTro needs an update", EventLogEntryType.Warning);
				mWebUpdate = modGenerale.CheckUpdate((s, Attivita) => Global.SystemLog.WriteEntry("WebUpdate> " + Attivita.ToString(), EventLogEntryType.Information));
			}));
		}

		private void Portal_OnNeedRestart(object sender)
		{
			Global.SystemLog.WriteEntry("GarriTro restarting the portal connection", EventLogEntryType.Warning);
			StartPortal();
		}

		private void frmDebug_FormClosing(object sender, FormClosingEventArgs e)
		{
			Global.SystemLog.OnWriteEntry -= SystemLog_OnWriteEntry;
			mPortal?.Stop();
		}
	}
}
