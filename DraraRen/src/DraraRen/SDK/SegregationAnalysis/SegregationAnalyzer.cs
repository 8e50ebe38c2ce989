using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using NLog;
using SerTypes;

namespace DraraRen.SDK.SegregationAnalysis
{
	/// <summary>
	/// Splits a temperature scan into fixed-length segments, analyses each once enough rows past
	/// its end have arrived, and keeps running counts and hot locations across the project.
	/// </summary>
	public class SegregationAnalyzer
	{
		/// <summary>
		/// Fractions of the sorted spots dropped at each end before the differential is taken, so a
		/// few extreme readings cannot decide the result.
		/// </summary>
		public const double ColdestIgnoredPercentage = 0.01;
		public const double HottestIgnoredPercentage = 0.015;
		/// <summary>
		/// Fractions of a segment's counted rows; sensors below the on-mat minimum are dropped, and
		/// edge sensors above the off-mat maximum count as off the mat.
		/// </summary>
		public const double SensorMinSpotsOnMatPercentage = 0.03;
		public const double SensorMaxSpotsOffMatPercentage = 0.02;

		/// <summary>
		/// A differential above 139 (13.9 degrees) and up to 278 is moderate; above 278 is severe.
		/// </summary>
		public static int SegmentModerateSegregationThreshold = 139; // tenths of degrees.
		public static int SegmentSevereSegregationThreshold = 278; // tenths of degrees.
		public static int PaverStopThreshold = 60; // in cm
		// When evaluating the profile, ignore this
		// distance after a paver stop because of the common hot spot.
		public static double IgnoreBeforePaverStop = 61;
		/// <summary>
		/// Rows this many cm after a paver stop are skipped, and the "before" distance also delays
		/// segment evaluation.
		/// </summary>
		public static double IgnoreAfterPaverStop = 244;

		private bool m_AutoJoint = false;
		private Logger m_Logger = LogManager.GetLogger("QA_Tex244f");
		public int ProfileMargin = 2;
		private int m_ProfileBeginningLocation_cm;
		private int m_ProfileLength_cm;
		private int m_RowSpace_cm;
		private int m_SegmentEnd_cm;
		private int m_NextExpectedRowDistance_cm;
		private int m_SegmentBeginningLocation_cm;
		private int m_NextExpectedSegmentDistance_cm;
		/// <summary>
		/// Holds int.MaxValue while no finished segment is waiting to be analysed.
		/// </summary>
		private int m_SegmentEvalDistance = int.MaxValue; // Used to simplify evaluation for profile segments that stretch over multiple Hot Data Packets.
		private List<ThermalRow> m_RasteredRows;
		ThermalRow[] m_Segment;
		private LinearFunction m_TempUseThresholdFunction;
		private List<HotLocation> m_HotLocations;
		private bool m_IsInitialized = false;

		public int NumberOfProfiles = 0;
		public int NumberSevere = 0;
		public int NumberModerate = 0;

		private List<SegregationResult> m_Results;
		public List<SegregationResult> Results { get { return m_Results; } set { m_Results = value; } }
		public List<HotLocation> HotLocations { get { return m_HotLocations; } }

		public SegregationAnalyzer()
		{
			m_Results = new List<SegregationResult>(32);

			m_TempUseThresholdFunction = new LinearFunction();
			// Fits a line mapping peak temperature to the lowest temperature counted as on the
			// mat, both in whole degrees; with a peak of 160 the line gives about 93.
			m_TempUseThresholdFunction.InitFromRegression(
				new double[] { 177, 160, 149, 138, 127 },
				new double[] { 107, 93, 82, 82, 71 });
		}

		public bool AutoJoint { get { return m_AutoJoint; } set { m_AutoJoint = value; } }

		/// <summary>
		/// Primarily for testing and a new start
		/// </summary>
		public void Reset()
		{
			// Only the flag is cleared; the next AddThermalRow reinitialises rows, results and hot
			// locations from its settings.
			m_IsInitialized = false;
			NumberOfProfiles = 0;
			NumberSevere = 0;
			NumberModerate = 0;
		}

		/// <summary>
		/// Add a Thermal Row to the segegation analysis, 
		/// and raster it if required to fill in for missing rows.
		/// </summary>
		/// <param name="row"></param>
		/// <param name="projectSettings"></param>
		/// <param name="paverStops">complete list of paver stops recorded in current project</param>
		/// <returns>true when all required data is present to perform analysis on last recorded segment</returns>
		public bool AddThermalRow(ThermalRow row, ProjectSettings projectSettings, PaverStop[] paverStops, int startDistanceCM, decimal startDistance)
		{
			// Initialize, when first row is submitted.
			if (!m_IsInitialized)
			{
				// Settings null leaves the analyzer uninitialised, so every row is refused until
				// settings arrive.
				this.InitEvaluation(projectSettings, startDistanceCM);
				if (!m_IsInitialized) return false;
			}

			// Evaluate/analyse result of previously recorded segment
			if (row.Distance >= m_SegmentEvalDistance)
			{
				// reset segment eval distance counter to avoid evaluation from multiple HDPs
				m_SegmentEvalDistance = int.MaxValue;
				// Any failure during analysis drops that segment without a result, and m_Segment
				// is kept because the reset is skipped.
				try
				{
					SegregationResult result = AnalyseProfile(m_Segment, projectSettings, paverStops, startDistance);
					m_Results.Add(result);

					if (result.IsEvaluated)
					{
						NumberOfProfiles++;
					}
					if (result.IsSevereSegregation)
					{
						NumberSevere++;
					}
					else if (result.IsModerateSegregation)
					{
						NumberModerate++;
					}
					// Reset segment at end of row acquistition.
					m_Segment = null;
				}
				catch (Exception) { }
			}

			// If row is out of sequence or missing
			if (row.Distance >= m_NextExpectedRowDistance_cm)
			{
				// Add missing lines for raster analysis
				while (row.Distance > m_NextExpectedRowDistance_cm + m_RowSpace_cm)
				{
					// Skips the expected slots of missing rows so that later rows stay on the
					// row-spacing grid.
					m_NextExpectedRowDistance_cm += m_RowSpace_cm;
				}
				m_RasteredRows.Add(row);
				m_NextExpectedRowDistance_cm += m_RowSpace_cm;
				if (m_NextExpectedRowDistance_cm >= m_SegmentEnd_cm)
				{
					m_Segment = m_RasteredRows.ToArray();
					// The finished segment waits until the scan is IgnoreBeforePaverStop cm
					// further on, so a paver stop just past its end can still be found in the list
					// of stops.
					m_SegmentEvalDistance = (int)(row.Distance + IgnoreBeforePaverStop);
					// start new segment 
					m_RasteredRows = new List<ThermalRow>(512);
					// The segment end moves by whole segment lengths, whatever the row distance,
					// so segments never drift; after a gap it moves past the next expected row.
					do
					{
						m_SegmentEnd_cm += m_ProfileLength_cm;
					}
					while (m_ProfileLength_cm > 0 && m_SegmentEnd_cm <= m_NextExpectedRowDistance_cm);
				}
			}
			else
			{
				// Rows at or behind the next expected distance are duplicates or out of order and
				// are not added.
				return false;
			}
			return true;
		}

		/// <summary>
		/// Analyse the ThermalRows of a segment
		/// </summary>
		/// <param name="segment"></param>
		/// <param name="projectSettings"></param>
		/// <param name="paverStops"></param>
		/// <param name="startDistance"></param>
		public SegregationResult AnalyseProfile(ThermalRow[] segment,
			ProjectSettings projectSettings, PaverStop[] paverStops, decimal startDistance)
		{
			SegregationResult result = new SegregationResult();
			result.IsEvaluated = false;
			// projectSettings.SegmentLength is in cm but LocationOffset is in meters
			result.SegmentIndex = (int)((((double)segment[0].Distance / 100.0) -
				((double)startDistance)) / ((double)projectSettings.SegmentLength / 100.0));
			result.BeginningLocation = result.SegmentIndex * ((double)projectSettings.SegmentLength / 100.0);
			result.SegmentLength = ((double)projectSettings.SegmentLength / 100.0);
			// segment[0] is read above, so a null or empty segment throws before this check can
			// return.
			if (segment == null || segment.Length == 0)
			{
				return result;
			}

			// Calculate temperature use threshold
			short useThreshold1Degree = CalculateTempUseThreshold(segment);

			Int32 distanceCM = segment[0].Distance;

			// Intialize temperatures used to find max/min spots
			short maxTemp = 10000;
			short minTemp = (short)(-400);

			// Create auto left/ autoright join.
			BitArray sampleRowUsed = new BitArray(segment.Length);
			BitArray sensorUsed = GetUsedSensors(projectSettings);

			// Indicate if sensors should be ignored, becuase they were off when thermal 
			// differential start/stop messages were recieved.
			bool autoLeftSensorJoint = m_AutoJoint;
			bool autoRightSensorJoint = m_AutoJoint;

			ProfileCounts profileCounts = GetSensorsOnAndOffMat(
				segment, paverStops, ref sensorUsed, ref sampleRowUsed, useThreshold1Degree);
			// Sensor 0 saw no readings, so every row fell inside a paver stop.
			if (profileCounts.OnMat[0] + profileCounts.OffMat[0] == 0)
			{
				result.CoveredByPaverStops = true;
				return result;
			}

			// association requires sensors to be on mat a percentage of time
			for (int i = 0; i < sensorUsed.Length; i++)
			{
				// if sensor is mostly on the road, keep it included
				if (profileCounts.OnMat[i] <
					profileCounts.SensorMinSpotsOnMat)
				{
					// Sensors with too few on-mat readings are excluded from the analysis.
					sensorUsed[i] = false;
				}
			}

			// find offmat sensors used for outer left and right outer
			// sensor joints
			int outerLeftStart = GetOuterLeftFirstSensor(profileCounts, sensorUsed, autoLeftSensorJoint);
			int outerRightEnd = GetOuterRightEndSensor(profileCounts, sensorUsed, autoRightSensorJoint);
			bool foundSensorsToUse = false;
			// A range emptied by the margin, with start past end, also counts as having no
			// sensors.
			for (int i = outerLeftStart; i <= outerRightEnd; i++)
			{
				if (sensorUsed[i])
				{
					foundSensorsToUse = true;
					break;
				}
			}

			if (!foundSensorsToUse)
			{
				result.NoSensorsToAnalyse = true;
				return result;
			}

			List<ThermalSpot> spots = GetAnalysedSpots(segment, sampleRowUsed, sensorUsed, outerLeftStart, outerRightEnd, useThreshold1Degree);

			ExtractHotLocations(spots);

			// Sort spots by value
			spots.Sort(new SampleSpotTemperatureComparer());
			int ignoredColdestSpots = (int)(ColdestIgnoredPercentage * spots.Count);
			int ignoredHotestSpots = (int)(HottestIgnoredPercentage * spots.Count);
			// Trimming must leave at least one spot, since spots[0] and the last spot are read
			// next; an empty list also ends here.
			if (ignoredColdestSpots + ignoredHotestSpots >= spots.Count)
			{
				result.NoSensorsToAnalyse = true;
				return result;
			}
			// Coldest spots are removed first; the hottest are then counted from the shortened
			// list.
			spots.RemoveRange(0, ignoredColdestSpots);
			spots.RemoveRange(spots.Count - ignoredHotestSpots, ignoredHotestSpots);

			// minimum on top of list now.
			minTemp = spots[0].Temperature;
			// maximum on bottom of list now.
			maxTemp = spots[spots.Count - 1].Temperature;

			result.MaxTemperature = maxTemp;
			result.MinTemperature = minTemp;
			// Differential is in tenths of degrees, like the thresholds it is compared with.
			result.TemperatureDifferential = (ushort)(maxTemp - minTemp);
			result.NumberOfSpotsAnalysed = spots.Count;
			// Exactly one of moderate and severe can be true; a differential equal to a threshold
			// falls in the lower class.
			result.IsModerateSegregation = result.TemperatureDifferential > SegmentModerateSegregationThreshold &&
				result.TemperatureDifferential <= SegmentSevereSegregationThreshold;
			result.IsSevereSegregation = result.TemperatureDifferential > SegmentSevereSegregationThreshold;
			result.IsEvaluated = true;
			result.AnalysedSpots = spots;

			return result;
		}

		/// <summary>
		/// Returns the on-mat threshold in tenths of degrees: below a 90-degree peak it is fixed at
		/// 900; otherwise a 1500 peak maps through the line at 150 and back to tenths.
		/// </summary>
		public short CalculateTempUseThreshold(ThermalRow[] segment)
		{
			short tempUseThreshold = 0;
			short maxSpotTemperature = (short)(-400); // max value for spots of the segment
			for (int i = 0; i < segment.Length; i++)
			{
				for (int ii = 0; ii < segment[i].Spots.Length; ii++)
				{
					maxSpotTemperature = Math.Max(maxSpotTemperature, segment[i].Spots[ii]);
				}
			}

			if (maxSpotTemperature < 900)
			{
				tempUseThreshold = 900;
			}
			else
			{
				// Get the 0.1 degree temp limit.
				tempUseThreshold =
					(short)(m_TempUseThresholdFunction.F((float)(0.1 * maxSpotTemperature)) * 10.0f);
			}
			return tempUseThreshold;
		}

		/// <summary>
		/// Find which sensor are used for calculaton of segregation, not all, and not all projects.
		/// </summary>
		/// <param name="projSettings"></param>
		/// <returns></returns>
		public BitArray GetUsedSensors(ProjectSettings projSettings)
		{
			// All sensors start in use; SensorsOffMat shorter than the sensor count leaves the
			// rest in use.
			BitArray result = new BitArray(projSettings.NumberOfSensors, true);

			if (projSettings.SensorsOffMat != null)
			{
				for (int i = 0; i < result.Length; i++)
				{
					if (projSettings.SensorsOffMat.Length > i)
					{
						result[i] = !projSettings.SensorsOffMat[i];
					}
				}
			}
			return result;
		}

		/// <summary>  Count for each sensor the readings on and off the mat, for all rows
		/// outside of paver stops.</summary>
		/// <param name="segment">segment to be processed</param>
		/// <param name="sensorUsed">array of sensors, gives the number of sensors to count.</param>
		/// <param name="sampleRowUsed">Array of all the rows to be used in the analysis.  Rows
		/// outside of paver stops are marked as used.</param>
		/// <returns>counts of readings on and off mat per sensor, with the minimum number of
		/// on mat readings and the maximum number of off mat readings</returns>
		public ProfileCounts GetSensorsOnAndOffMat(ThermalRow[] segment, PaverStop[] paverStops,
			ref BitArray sensorUsed, ref BitArray sampleRowUsed, short tempUseThreshold)
		{
			// Sizes come from the sensor count, so a row with more spots than sensors would index
			// past the arrays.
			ProfileCounts profileCounts = new ProfileCounts(sensorUsed.Count);
			PaverStopDetector paverStopDetector = new PaverStopDetector(paverStops,
				(int)IgnoreBeforePaverStop, (int)IgnoreAfterPaverStop);
			for (int i = 0; i < segment.Length; i++)
			{
				if (!paverStopDetector.IsDistanceInPaverStop(segment[i].Distance))
				{
					sampleRowUsed[i] = true;
					for (int j = 0; j < segment[i].Spots.Length; j++)
					{
						// Rejection based on temperature threshold for segregation is done here.
						if (segment[i].Spots[j] < tempUseThreshold)
						{
							profileCounts.OffMat[j] += 1;
						}
						else
						{
							profileCounts.OnMat[j] += 1;
						}
					}
				}
			}
			// For sensors that are mostly on mat, we'll determine a minumum number of readings
			// that should be there.
			profileCounts.SensorMinSpotsOnMat = (int)(SensorMinSpotsOnMatPercentage *
			(profileCounts.OnMat[0] + profileCounts.OffMat[0]));
			// For sensors that are mostly off mat, we'll determine a maximum number of readings
			// that should be there.
			profileCounts.SensorMaxSpotsOffMat = (int)(SensorMaxSpotsOffMatPercentage *
				(profileCounts.OnMat[0] + profileCounts.OffMat[0]));

			return profileCounts;
		}

		/// <summary>
		/// Finds the first used sensor; with auto joint, an off-mat left edge moves the start
		/// inward by ProfileMargin sensors.
		/// </summary>
		public int GetOuterLeftFirstSensor(ProfileCounts profileCounts, BitArray sensorUsed, bool autoLeftJoint)
		{
			int outerLeftStart = 0;
			// find offmat sensors used for outer left sensor joint
			for (outerLeftStart = 0; outerLeftStart < sensorUsed.Length; outerLeftStart++)
			{
				if (sensorUsed[outerLeftStart])
				{
					break;
				}
			}
			if (outerLeftStart != 0 ||
				profileCounts.OffMat[0] > profileCounts.SensorMaxSpotsOffMat)
			{
				if (autoLeftJoint)
				{
					outerLeftStart += ProfileMargin;
				}
			}
			return outerLeftStart;
		}

		public int GetOuterRightEndSensor(ProfileCounts profileCounts, BitArray sensorUsed, bool autoRightJoint)
		{
			int outerRightEnd = sensorUsed.Length - 1;
			// find offmat sensors used for outer right sensor joint
			for (outerRightEnd = sensorUsed.Length - 1; outerRightEnd > 0; outerRightEnd--)
			{
				if (sensorUsed[outerRightEnd])
				{
					break;
				}
			}
			if (outerRightEnd != sensorUsed.Length - 1 ||
				profileCounts.OffMat[sensorUsed.Length - 1] > profileCounts.SensorMaxSpotsOffMat)
			{
				if (autoRightJoint)
				{
					outerRightEnd -= ProfileMargin;
				}
			}
			return outerRightEnd;
		}

		public List<ThermalSpot> GetAnalysedSpots(
			ThermalRow[] segment, BitArray sampleRowUsed, BitArray sensorUsed,
			int outerLeftStart, int outerRightEnd, short tempUseThreshold)
		{
			// Only spots at or above the threshold on used sensors of used rows are kept, in row
			// then sensor order.
			List<ThermalSpot> spots = new List<ThermalSpot>(7000);
			for (int i = 0; i < sampleRowUsed.Count; i++)
			{
				if (sampleRowUsed[i])
				{
					for (int j = outerLeftStart; j <= outerRightEnd; j++)
					{
						if (sensorUsed[j])
						{
							short temperature = segment[i].Spots[j];
							// Rejection based on temperature threshold for segregation is done here.
							// This doesn't require an adjustment for paver stops.
							if (temperature >= tempUseThreshold)
							{
								spots.Add(new ThermalSpot(segment[i], j, temperature));
							}
						}
					}
				}
			}

			return spots;
		}

		/// <summary>
		/// Expects spots in distance order, as produced before sorting; hot spots within
		/// MinWidthInCM of the last location extend it, farther ones start a new one.
		/// </summary>
		public void ExtractHotLocations(List<ThermalSpot> thermalSpots)
		{
			foreach (ThermalSpot spot in thermalSpots)
			{
				if (spot.Temperature >= HotLocation.TempThresholdTenthDegrees)
				{
					ThermalRow path = spot.ThermalRow;
					// First
					if (m_HotLocations.Count == 0)
					{
						m_HotLocations.Add(new HotLocation(path, spot.Temperature));
					}
					// New HotLocation
					else
					{
						HotLocation existing = m_HotLocations[m_HotLocations.Count - 1];
						if (path.Distance > (existing.EndingLocation.Distance +
							HotLocation.MinWidthInCM))
						{
							m_HotLocations.Add(new HotLocation(path, spot.Temperature));
						}
						// Extend this one
						else
						{
							existing.EndingLocation = path;
							existing.TemperatureMax = Math.Max(existing.TemperatureMax, spot.Temperature);
						}
					}
				}
			}
		}

		private void InitEvaluation(ProjectSettings projectSettings, int startDistanceCM)
		{
			if (projectSettings == null)
			{
				return;
			}
			// Create auto left/ autoright join.
			m_AutoJoint = true;
			// Auto joint is on only when no sensor is marked off the mat; SensorsOffMat null
			// leaves it on.
			for (int i = 0; projectSettings.SensorsOffMat != null && i < projectSettings.SensorsOffMat.Length; i++)
			{
				if (projectSettings.SensorsOffMat[i])
				{
					m_AutoJoint = false;
					break;
				}
			}
			// Reserve memory
			m_HotLocations = new List<HotLocation>();
			m_Results = new List<SegregationResult>(32);
			m_ProfileBeginningLocation_cm = startDistanceCM; // samples have location in cm
			m_ProfileLength_cm = projectSettings.SegmentLength;
			m_RowSpace_cm = projectSettings.RowSpace;
			m_SegmentEnd_cm = m_ProfileBeginningLocation_cm + m_ProfileLength_cm;
			m_NextExpectedRowDistance_cm = m_ProfileBeginningLocation_cm;
			m_SegmentBeginningLocation_cm = m_ProfileBeginningLocation_cm;
			m_NextExpectedSegmentDistance_cm = m_ProfileBeginningLocation_cm +
				(int)Math.Ceiling((double)(m_ProfileBeginningLocation_cm + m_ProfileLength_cm) / (double)m_RowSpace_cm) * m_RowSpace_cm;
			m_RasteredRows = new List<ThermalRow>(512);
			m_Segment = null;
			m_SegmentEvalDistance = int.MaxValue;
			m_IsInitialized = true;
		}
	}
}
