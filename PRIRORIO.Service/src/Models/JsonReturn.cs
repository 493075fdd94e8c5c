/*
 * Holds a portal reply: success flag, message and untyped payload.
 */
namespace PRIRORIO.Service.Models
{
	public class JsonReturn
	{
		public bool success { get; set; }

		public string message { get; set; }

		public object model { get; set; }
	}
}
