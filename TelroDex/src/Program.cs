/*
 * Moves .xml and .log files created more than a year ago out of each existing folder named on the
 * command line into a per-user staging folder under local application data. It then sends every
 * file in that staging folder to the Recycle Bin. The recycle step runs even with no arguments, so
 * files left there by earlier runs are recycled too.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace TelroDex
{
    class Program
    {
        static void Main(string[] args)
        {
            var Recycle_di = GetWorkingFolder();

            if (args.Count() > 0)
            {
                foreach (string s in args)
                {
                    DirectoryInfo diSource = new DirectoryInfo(s);

                    if (diSource.Exists)
                    {
                        MoveSourceFiles(diSource, Recycle_di);
                    }
                }
            }

            SendToRecycleBin(Recycle_di);
        }

        private static DirectoryInfo GetWorkingFolder()
        {
            string Recycle_folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;

            if (!Directory.Exists(Recycle_folder))
            {
                Directory.CreateDirectory(Recycle_folder);
            }

            return new DirectoryInfo(Recycle_folder);
        }

        private static void MoveSourceFiles(DirectoryInfo diSource, DirectoryInfo diDestination)
        {
            DateTime today = DateTime.Now.Date;
            List<string> file_list = new List<string>();

            // Only the top folder is searched. The exact, case-sensitive Extension check drops
            // files the wildcard also matches, such as "a.xmlold". Age counts whole days, so a
            // file created 366 days ago qualifies and one created 365 days ago does not.
            file_list.AddRange(diSource.EnumerateFiles(@"*.xml")
                .Where(m => m.Extension == ".xml" && (today - m.CreationTime.Date).TotalDays > 365)
                .Select(m => m.FullName));

            file_list.AddRange(diSource.EnumerateFiles(@"*.log")
                .Where(m => m.Extension == ".log" && (today - m.CreationTime.Date).TotalDays > 365)
                .Select(m => m.FullName));

            foreach (string file in file_list)
            {
                FileInfo fiFile = new FileInfo(file);
                // Overwrite is on, so same-named files from different source folders replace each
                // other and the last one copied wins.
                fiFile.CopyTo(diDestination.FullName + @"\" + fiFile.Name, true);
                fiFile.Delete();
            }
        }

        private static void SendToRecycleBin(DirectoryInfo diSource)
        {
            // The list is built before any file is deleted, so deleting does not disturb the
            // enumeration.
            List<string> files = diSource.EnumerateFiles()
                .Select(m => m.FullName)
                .ToList();

            foreach (string file in files)
            {
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(file
                    , Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs
                    , Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
            }
        }
    }
}
