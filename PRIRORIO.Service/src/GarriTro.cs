using PRIRORIO.Service.Code;
using PRIRORIO.Service.Models;
using System.Diagnostics;
using System.ServiceProcess;

namespace PRIRORIO.Service
{
	/// <summary>
	/// The Windows service: it runs the archiving engine between start and stop. A service shows
	/// no window, so an update request is only logged.
	/// </summary>
	public class GarriTro : ServiceBase
	{
		private Portal mPortal;

		public GarriTro()
		{
			ServiceName = "GarriTro";
			CanPauseAndContinue = true;
		}

		protected override void OnStart(string[] args)
		{
			StartPortal();
		}

		private void StartPortal()
		{
			mPortal = new Portal(EventLog);
			mPortal.OnNeedUpdate += sender => Global.SystemLog.WriteEntry("GarriTro needs an update", EventLogEntryType.Warning);
			mPortal.OnNeedRestart += sender => StartPortal();
			mPortal.Start(this);
		}

		protected override void OnStop()
		{
			mPortal.Stop();
		}

		protected override void OnPause()
		{
			mPortal.Pause();
		}

		protected override void OnContinue()
		{
			mPortal.Continue();
		}
	}
}
