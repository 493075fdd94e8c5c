using System;
using System.Diagnostics;

namespace PRIRORIO.Service.Code
{
	/// <summary>
	/// Process-wide state: the log and the lock that every writer to the ERP database takes.
	/// </summary>
	public static class Global
	{
		public static readonly object LockOracle = new object();

		public static class SystemLog
		{
			/// <summary>
			/// Set by Program and by the service; when null only the debug window gets the entries.
			/// </summary>
			public static EventLog EventLog { get; set; }

			/// <summary>
			/// The debug window's lines (frmDebug subscribes).
			/// </summary>
			public static event Action<string> OnWriteEntry;

			public static void WriteEntry(string Message, EventLogEntryType Type)
			{
				try
				{
					EventLog?.WriteEntry(Message, Type);
				}
				catch { }
				WriteEntryOnlyToDebugWindow(Message, Type);
			}

			public static void WriteEntryOnlyToDebugWindow(string Message, EventLogEntryType Type)
			{
				string line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {Type}: {Message}";
				Console.WriteLine(line);
				OnWriteEntry?.Invoke(line);
			}
		}
	}
}
