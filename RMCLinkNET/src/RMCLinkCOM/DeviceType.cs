namespace RMCLinkCOM
{
	// ENUMS            ============================== //

	internal enum DeviceType
	{
		/// <summary>
		/// Unknown device.
		/// </summary>
		dtUnknown = 0,

		/// <summary>
		/// Rotational motion controller.
		/// </summary>
		dtRMC100 = 1,

		/// <summary>
		/// Small rotational motion controller
		/// </summary>
		dtRMC70	 = 2,

		/// <summary>
		/// Large rotatoinal motion controller
		/// </summary>
		dtRMC150 = 3,
	}
}//namespace
