using System.Xml.Serialization;


namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Data received from Paveimager.
	/// </summary>
	public class TMData
	{
		/// <summary>
		/// All values are set only in the constructor and are not validated. The average thickness
		/// is passed in as given, not computed from left and right.
		/// </summary>
		double _thicknessLeft, _thicknessRight, _thicknessAverage, _temperatureLeft, _temperatureRight, _pavedArea, _pavedMass;

		/// <summary>
		/// The measured thickness left in cm.
		/// </summary>
		public double ThicknessLeft
		{
			get
			{
				return _thicknessLeft;
			}
		}

		/// <summary>
		/// The measured thickness right in cm.
		/// </summary>
		public double ThicknessRight
		{
			get
			{
				return _thicknessRight;
			}
		}

		/// <summary>
		/// The average measured thickness in cm.
		/// </summary>
		public double ThicknessAverage
		{
			get
			{
				return _thicknessAverage;
			}
		}

		/// <summary>
		/// The average measured temperature on the left in °C.
		/// </summary>
		public double TemperatureLeft
		{
			get
			{
				return _temperatureLeft;
			}
		}


		/// <summary>
		/// The average measured temperature on the right in °C.
		/// </summary>
		public double TemperatureRight
		{
			get
			{
				return _temperatureRight;
			}
		}


		/// <summary>
		/// The paved area in m².
		/// </summary>
		public double PavedArea
		{
			get
			{
				return _pavedArea;
			}
		}

		/// <summary>
		/// The paved mass in t.
		/// </summary>
		public double PavedMass
		{
			get
			{
				return _pavedMass;
			}
		}

		/// <summary>
		/// Creates a new instance of the TMData class.
		/// </summary>
		public TMData(double thicknessLeft, double thicknessRight, double thicknessAverage, double temperatureLeft, double temperatureRight, double pavedArea, double pavedMass)
		{
			// The units are cm for thickness, °C for temperature, m² for area and t for mass, as
			// the properties document; callers must pass them in these units.
			_thicknessLeft = thicknessLeft;
			_thicknessRight = thicknessRight;
			_thicknessAverage = thicknessAverage;
			_temperatureLeft = temperatureLeft;
			_temperatureRight = temperatureRight;
			_pavedArea = pavedArea;
			_pavedMass = pavedMass;
		}
	}
}
