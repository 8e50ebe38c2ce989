namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Summary description for ProfileStation.
	/// </summary>
	public class ProfileStation
	{
		/// <summary>
		/// Both fields are set only in the constructor, so a station is immutable. Distance is in
		/// metres from the profile start.
		/// </summary>
		private double distance;
		private int number;

		/// <summary>
		/// The location of this station from profile start (in metres).
		/// </summary>
		public double Distance
		{
			get
			{
				return distance;
			}
		}


		/// <summary>
		/// The number of this station.
		/// </summary>
		public int Number
		{
			get
			{
				return number;
			}
		}



		/// <summary>
		/// Create a profile station at the specified distance with the given number.
		/// </summary>
		/// <param name="number">number of the station</param>
		/// <param name="distance">distance from profile start</param>
		public ProfileStation(int number, double distance)
		{
			this.number = number;
			this.distance = distance;
		}
	}
}
