/*
 * One segment's analysis outcome; when IsEvaluated stays false, CoveredByPaverStops or
 * NoSensorsToAnalyse may give the reason.
 */
using System.Collections.Generic;

namespace DraraRen.SDK.SegregationAnalysis
{
	public class SegregationResult
	{
		public bool IsModerateSegregation;
		public bool IsSevereSegregation;
		/// <summary>
		/// MaxTemperature minus MinTemperature after trimming the extreme spots.
		/// </summary>
		public ushort TemperatureDifferential;
		public short MaxTemperature;
		public short MinTemperature;
		public double BeginningLocation; // meters
		public double SegmentLength; // meters
		public bool CoveredByPaverStops;
		public bool NoSensorsToAnalyse;
		public int SegmentIndex;
		public int NumberOfSpotsAnalysed;
		public bool IsEvaluated;
		public List<ThermalSpot> AnalysedSpots;
	}
}
