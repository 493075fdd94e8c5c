using System;
using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using static PRIRORIO.Service.Code.Global;
using PRIRORIO.Service.Code;

namespace PRIRORIO.Service
{
	static class Program
	{
		public static bool Debug { get; private set; }

		static void Main()
		{
				#region evento

				SystemLog.EventLog = new EventLog();
				SystemLog.EventLog.Source = "GarriTro";
				SystemLog.EventLog.Log = "Application";


				SystemLog.WriteEntry(string.Format("GarriTro started width process {0} width params '{1}'",
					Process.GetCurrentProcess().Id,
					Environment.CommandLine.ToLower()),
					EventLogEntryType.Information
				);
				#endregion

				// A Debug build always opens the GUI; a Release build runs the /i, /u, /start,
				// /stop and service branches below.
#if DEBUG
				Debug = true;
#endif
				// The switches are matched as substrings of the lowered command line, so the order
				// of the branches matters: "/i" or "/u" anywhere in the text would also match
				// longer switches tested after them.
				if (
					Environment.CommandLine.ToLower().Contains("/config") ||
					Environment.CommandLine.ToLower().Contains("/debug") ||
					(Debug)
				)
			{
				// The GUI runs on its own thread because WinForms needs a single-threaded
				// apartment, which must be set before Start.
				var t = new ThreadStart(() =>
				{
					StartGui();
				});
				var myThread = new Thread(t);

				// Need to set the apartment state before starting it.
				myThread.SetApartmentState(ApartmentState.STA);

                SystemLog.WriteEntry("GarriTro started STEP 1", EventLogEntryType.Information);
                myThread.Start();

			}
			else if (Environment.CommandLine.ToLower().Contains("/i"))
			{
				try
				{
					System.Configuration.Install.ManagedInstallerClass.InstallHelper(new[] { System.Reflection.Assembly.GetExecutingAssembly().Location });

				}
				catch (Exception ex)
				{
					System.Windows.Forms.MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName,
									System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
			}
			else if (Environment.CommandLine.ToLower().Contains("/u"))
			{
				System.Configuration.Install.ManagedInstallerClass.InstallHelper(new[] { "/u", System.Reflection.Assembly.GetExecutingAssembly().Location });
				
			}
			else if (Environment.CommandLine.ToLower().Contains("/start"))
			{
				try
				{
					ServiceController sc = new ServiceController("GarriTro");

					if (sc != null)
					{
						sc.Start();

					}

				}
				catch (Exception ex)
				{
					System.Windows.Forms.MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName,
									System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
			}
			else if (Environment.CommandLine.ToLower().Contains("/stop"))
			{
				try
				{
					ServiceController sc = new ServiceController("GarriTro");

					if (sc != null)
					{
						sc.Stop();
						// Waits at most 12 seconds; if the service has not stopped by then, the
						// timeout exception is shown in the message box.
						sc.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0, 0, 12));

					}

				}
				catch (Exception ex)
				{
					System.Windows.Forms.MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName,
									System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
			}
			else
			{
				// Reached only when no switch matched, which is how the Service Control Manager
				// launches the process.
				ServiceBase[] ServicesToRun;
				ServicesToRun = new ServiceBase[]
				{
											new GarriTro()
				};
				ServiceBase.Run(ServicesToRun);
			}
		}

		[STAThread]
		static void StartGui()
		{
			int waitProcessId = 0;
            SystemLog.WriteEntry("GarriTro started STEP 2", EventLogEntryType.Information);
            // An argument of the form /WaitProcess=<pid> makes the GUI wait for that process to
            // exit before starting.
            if (Environment.GetCommandLineArgs().Any(m => m.Contains("/WaitProcess=")))
            {
                foreach (string s in Environment.GetCommandLineArgs())
                {
                    if (s.Contains("/WaitProcess="))
                    {
                        string[] processId = s.Split(new[] { '=' });
                        SystemLog.WriteEntry("GarriTro started STEP 3", EventLogEntryType.Information);
                        // A malformed or missing pid, or a process that exits between the check
                        // and GetProcessById, lands in the catch, which falls back to a 30 second
                        // pause.
                        try
                        {
                            waitProcessId = Convert.ToInt32(processId[1]);
                            if (waitProcessId > 0 && Process.GetProcesses().Any(x => x.Id == waitProcessId))
                            {
                                SystemLog.WriteEntry(string.Format("GarriTro started STEP 4 '{0}'", waitProcessId), EventLogEntryType.Information);
                                var proc = Process.GetProcessById(waitProcessId);
                                proc.WaitForExit();
                            }
                        }
                        catch
                        {
                            SystemLog.WriteEntry("GarriTro started STEP 5", EventLogEntryType.Information);
                            System.Threading.Thread.Sleep(30000);
                        }
                        break;
                    }
                }
            }
            SystemLog.WriteEntry(string.Format("GarriTro started STEP 6 '{0}'", waitProcessId), EventLogEntryType.Information);
			// After waiting on a pid, other GarriTro processes are killed on each pass, retrying
			// every 30 seconds until none remain.
			if (waitProcessId > 0)
			{
				while (Program.AlreadyRunning(true))
					System.Threading.Thread.Sleep(30000);
			}

			if (Program.AlreadyRunning(false))
			{
				SystemLog.WriteEntry("GarriTro already running", EventLogEntryType.Information);
				// The exit code 183 tells the caller another instance already exists.
				Environment.Exit(183); //ERROR_ALREADY_EXISTS 0xB7
			}
			else
			{
				SystemLog.WriteEntry("GarriTro 'new App'", EventLogEntryType.Information);
				System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
				var app = new App();

				app.Run(Environment.GetCommandLineArgs());
			}
			
		}

		/// <summary>
		/// Counts other processes named GarriTro, excluding this one, and kills them when
		/// KillProcess is true. Processes whose module cannot be read are skipped silently.
		/// </summary>
		static bool AlreadyRunning(bool KillProcess)
		{
			int appRunning = 0;
			var processList = Process.GetProcesses();
			foreach (var process in processList)
				try
				{
					if (process.Id != Process.GetCurrentProcess().Id && (process.ProcessName == "GarriTro" || process.MainModule.ModuleName == "GarriTro.exe"))
					{
						string killProcessMessage = KillProcess ? ". Try killing..." : "";
						SystemLog.WriteEntry(string.Format("GarriTro another service running with pid: {0}{1}", process.Id, killProcessMessage), EventLogEntryType.Information);
						appRunning++;
						try
						{
							if (KillProcess)
							{
								process.Kill();
							}
						}
						catch (Exception ex)
						{
							SystemLog.WriteEntry("AlreadyRunning Exception: " + Funzioni.ErrorMessage(ex), EventLogEntryType.Error);
						}
					}
				}
				catch { }
				finally { process.Dispose(); }
			return appRunning > 0;
		}
	}
}
