using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;

namespace PRIRORIO.Service
{
	/// <summary>
	/// Registers the executable as an auto-start service under LocalSystem; ServiceName must match
	/// the name used by ServiceController in Program.
	/// </summary>
	[RunInstaller(true)]
	public class GarriTroInstaller : Installer
	{
		public GarriTroInstaller()
		{
			
			var processInstaller = new ServiceProcessInstaller();
			var serviceInstaller = new ServiceInstaller();

			//set the privileges
			processInstaller.Account = ServiceAccount.LocalSystem;
			processInstaller.Username = null;
			processInstaller.Password = null;

			serviceInstaller.DisplayName = "GarriTro";
			serviceInstaller.Description = "Servizio Archivizione Documentale Bradaren";
			serviceInstaller.StartType = ServiceStartMode.Automatic;

			//must be the same as what was set in Program's ServiceBase derived class.
			serviceInstaller.ServiceName = "GarriTro";

			//add both installers
			Installers.Add(processInstaller);
			Installers.Add(serviceInstaller);
		}
	}
}
