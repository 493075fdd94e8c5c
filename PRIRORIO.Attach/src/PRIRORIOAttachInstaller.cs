/*
 * Registers the program as a Windows service: on install, two installers set the account it runs
 * under and its name, description and automatic start.
 */
using System.Configuration.Install;
using System.ServiceProcess;

namespace PRIRORIO.Attach
{
    [System.ComponentModel.RunInstaller(true)]
    public class PRIRORIOAttachInstaller : System.Configuration.Install.Installer
    {
        public PRIRORIOAttachInstaller()
        {
            ServiceProcessInstaller processInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            ServiceInstaller serviceInstaller = new System.ServiceProcess.ServiceInstaller();

            // LocalSystem needs no credentials, so username and password stay null.
            processInstaller.Account = ServiceAccount.LocalSystem;
            processInstaller.Username = null;
            processInstaller.Password = null;

            serviceInstaller.DisplayName = "PRIRORIOAttach";
            serviceInstaller.Description = "Servizio Archivizione Documentale Bradaren";
            serviceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic;
            // Must match the name the /start and /stop switches pass to ServiceController.
            serviceInstaller.ServiceName = "PRIRORIOAttach";

            Installers.Add(processInstaller);
            Installers.Add(serviceInstaller);
        }
    }
}
