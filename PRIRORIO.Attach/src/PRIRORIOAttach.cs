namespace PRIRORIO.Attach
{
	/// <summary>
	/// GarriTro's application host under the name this Program starts.
	/// </summary>
	class App : PRIRORIO.Service.App
	{
	}

	/// <summary>
	/// GarriTro's service under the name that PRIRORIOAttachInstaller registers.
	/// </summary>
	class PRIRORIOAttach : PRIRORIO.Service.GarriTro
	{
		public PRIRORIOAttach()
		{
			ServiceName = "PRIRORIOAttach";
		}
	}
}
