namespace ESRI.PRIREFEN.GISXDE.Config
{
	/// <summary>
	/// GDE Message Type
	/// </summary>
	public enum GDEMessageType
	{
		/// <summary>
		/// Error
		/// </summary>
		Error,
		/// <summary>
		/// Warning
		/// </summary>
		Warning,
		/// <summary>
		/// Informative
		/// </summary>
		Informative
	}

	/// <summary>
	/// GDE Parameter Direction
	/// </summary>
	public enum GDEParameterDirection
	{
		/// <summary>
		/// as input
		/// </summary>
		input,
		/// <summary>
		/// as ouput
		/// </summary>
		output
	}
}
