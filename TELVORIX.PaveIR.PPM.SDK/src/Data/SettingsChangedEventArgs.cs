namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Some arguments that are passed with the <see cref="ApplicationSettings.OnSettingsChanged"/> event.
	/// </summary>
	public class SettingsChangedEventArgs
	{
		bool reloadRequired;

		/// <summary>
		/// true, if currenly opened project must be reloaded for the settings to take affect.
		/// </summary>
		public bool IsReloadRequired
		{
			get
			{
				return reloadRequired;
			}
		}

		/// <summary>
		/// Creates a new instance of the <see cref="SettingsChangedEventArgs"/> class with the specified parameters.
		/// </summary>
		/// <param name="reloadRequired"></param>
		public SettingsChangedEventArgs(bool reloadRequired = false)
		{
			// The value is fixed at construction. Omitting the argument means no reload is
			// required.
			this.reloadRequired = reloadRequired;
		}
	}
}
