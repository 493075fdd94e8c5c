using Ionic.Zip;
using System;
using System.Configuration.Install;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;

namespace PRIRORIO.Attach
{
    static class Program
    {
        public static bool Debug { get; private set; }

        // Punto di partenza. Viene avviata l'applicazione vera e propria oppure installata/disinstallata come servizio di Windows
        // a seconda degli argomenti.
        static void Main()
        {

#if DEBUG
            Debug = true;
#endif

            // Switches are matched as lowercase substrings of the whole command line, so the first
            // matching branch wins in the order written.
            if ((Environment.CommandLine.ToLower().Contains("/config")) || (Environment.CommandLine.ToLower().Contains("/debug")) || Debug)
            {
                ThreadStart ts = new ThreadStart(delegate ()
                {
                    StartGui();
                });
                Thread thread = new Thread(ts);
                // Windows Forms needs a single-threaded apartment, so the window runs on its own
                // STA thread.
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
            }
            else if (Environment.CommandLine.ToLower().Contains("/i"))
            {
                try { ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location }); }
                catch (Exception ex) { MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error); }
            }
            else if (Environment.CommandLine.ToLower().Contains("/u"))
            {
                // The leading "/u" switch tells InstallHelper to uninstall rather than install the
                // assembly.
                ManagedInstallerClass.InstallHelper(new string[] { "/u", Assembly.GetExecutingAssembly().Location });
            }
            else if (Environment.CommandLine.ToLower().Contains("/start"))
            {
                try
                {
                    ServiceController svr = new ServiceController("PRIRORIOAttach");
                    if (svr != null)
                    {
                        svr.Start();
                    }
                }
                catch (Exception ex) { MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error); }

            }
            else if (Environment.CommandLine.ToLower().Contains("/stop"))
            {
                try
                {
                    ServiceController svr = new ServiceController("PRIRORIOAttach");
                    if (svr != null)
                    {
                        // WaitForStatus throws a timeout exception if the service is not stopped
                        // within 12 seconds, and the catch below shows it in a message box.
                        svr.Stop();
                        svr.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMilliseconds(12000));
                    }

                }
                catch (Exception ex) { MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error); }

            }
            else
            {
                ServiceBase[] ServicesToRun = new ServiceBase[]
                {
                    new PRIRORIOAttach()
                };
                // Reached when no switch is given, which is how the Service Control Manager starts
                // the executable.
                ServiceBase.Run(ServicesToRun);
            }
        }


        // Avvia l'applicazione.
        [STAThread]
        private static void StartGui()
        {

            // Evita che l'applicazione possa venir avviata più di una volta.
            if (AlreadyRunning())
            {
                // Environment.Exit ends the whole process with code 183, so the return after it is
                // never reached.
                Environment.Exit(183);
                return;
            }

            // Con questa istruzione specifico all'applicazione windows forms di usare un nuovo
            //  stile di rendering che viene utilizzato nelle classi di controllo dell'interfaccia
            //  utente (appare a partire dalla versione .NET 2.0 che introduce questa nuova opzione).
            Application.SetCompatibleTextRenderingDefault(false);


            // accetta gli eventuali argomenti da riga di comando.
            string[] parameters = Environment.GetCommandLineArgs();

            // crea un'istanza della classe App che funge da gestore dell'intera applicazione.
            App app = new App();
            // The full argument list is passed on, including the executable path as its first
            // element.
            app.Run(parameters);
        }


        // Verifica se l'applicazione sta già girando.
        static bool AlreadyRunning()
        {
            int numberOfProcesses = 0;
            Process[] processes = Process.GetProcesses();
            foreach (Process process in processes)
            {
                try
                {
                    // Reading MainModule can throw for processes owned by other users or by the
                    // system, so those processes are skipped.
                    if (process.ProcessName == "PRIRORIOAttach" || process.MainModule.ModuleName == "PRIRORIOAttach.exe") numberOfProcesses += 1;
                }
                catch {}
            }

            // The current process is counted as well, so only a count above one means another
            // instance is running.
            return numberOfProcesses > 1;
        }


    }

}
