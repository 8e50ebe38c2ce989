/*
 * The version 4 logfile contract, combining file identity and sample data with header fields,
 * station settings and Excel export. Operator, roadway, comment, layer and station values can be
 * set, while recording parameters such as sample rate, sensor count and segment length are
 * read-only. StationsChanged sits alongside the settable station fields.
 */
using System;
using System.IO;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ILogfileV4 : ILogfile, ILogfileData
	{
		event EventHandler StationsChanged;

		DateTime CreationDate
		{
			get;
		}

		DateTime StartTime
		{
			get;
		}

		string OperatorName
		{
			get;
			set;
		}

		string RoadwayID
		{
			get;
			set;
		}

		string StartLocation
		{
			get;
			set;
		}

		string Comment
		{
			get;
			set;
		}

		int Lift
		{
			get;
			set;
		}

		double LayerThickness
		{
			get;
			set;
		}

		double PavingWidth
		{
			get;
			set;
		}

		double SampleRate
		{
			get;
		}

		double RollingRadius
		{
			get;
		}

		double SensorDistance
		{
			get;
		}

		double MeasureHeight
		{
			get;
			set;
		}

		int NumberOfSensors
		{
			get;
		}

		double StartStation
		{
			get;
			set;
		}

		double StartStationOffset
		{
			get;
			set;
		}

        double StationDistance
		{
			get;
			set;
		}

		bool StationsAscending
		{
			get;
			set;
		}


		double SegmentLength
		{
			get;
		}

		double DistanceCorrectionFactor
		{
			get;
		}

		/// <summary>
		/// Maps a distance along the recording to a station value.
		/// </summary>
		double GetStation(double distance);

		/// <summary>
		/// Each export method writes to a StreamWriter supplied by the caller and receives the
		/// current IUnits.
		/// </summary>
		void ExportHeaderToExcel(StreamWriter sw, IUnits units);

		void ExportThermalRowsToExcel(StreamWriter sw, IUnits units);

		void ExportSingleIRValuesToExcel(StreamWriter sw, IUnits units);

		void ExportWeatherDataToExcel(StreamWriter sw, IUnits units);
	}
}
