using System;

namespace PRIRORIO.Service.Code
{
	public static class Funzioni
	{
		/// <summary>
		/// The exception's message followed by those of its inner exceptions.
		/// </summary>
		public static string ErrorMessage(Exception ex)
		{
			string message = ex.Message;
			for (Exception inner = ex.InnerException; inner != null; inner = inner.InnerException)
			{
				message += " -> " + inner.Message;
			}
			return message;
		}
	}
}
