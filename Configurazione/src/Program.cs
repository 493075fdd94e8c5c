/*
 * Starts GarriTro.exe with the "/config" argument from the directory of the running assembly, then
 * returns without waiting for it to finish.
 */
using System.Diagnostics;
using System.Reflection;
using System.IO;

namespace Configurazione
{
    class Program
    {
        static void Main(string[] args)
        {
            Process process = new Process();
            // Using the assembly's folder rather than the working directory finds GarriTro.exe
            // even when launched from elsewhere.
            string pathAppName = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            process.StartInfo.FileName = pathAppName + "\\GarriTro.exe";
            process.StartInfo.Arguments = "/config";
            process.Start();
        }
    }
}
