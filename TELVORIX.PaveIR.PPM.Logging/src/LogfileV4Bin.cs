/*
 * Loads and saves the header, station settings and sensor rows of a binary version 4 paving log
 * through the native PaveDataLoggerPC.dll, and exports them as semicolon-separated text. BeginRead
 * and BeginWrite queue Read or Write on the thread pool. Each worker opens the file with
 * PDLO_Init, checks the native status codes it relies on, closes the file with PDLO_Exit in a
 * finally block, and then reports through the LogfileStreamingResult and the stored callback. Read
 * converts imperial files to metric, builds one SampleRow per native row, tracks minimum and
 * maximum temperature and day rollovers, and may block on a user decision about distance
 * correction. Write converts the in-memory values back to the file's units before updating the
 * header and the station info.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Runtime.InteropServices;
using System.Collections.Generic;

using TELVORIX.PaveIR.PPM.SDK;
using SerTypes;
using TELVORIX.PaveIR.PPM.Strings;

using NLog;

namespace TELVORIX.PaveIR.PPM.Logging
{
	/// <summary>
	/// Represents a binary log file version V4.
	/// </summary>
	[System.Diagnostics.DebuggerDisplay("LogfileV4Bin (file version = {Version})")]
	public class LogfileV4Bin :
		ILogfileV4, ILogfileStreaming
	{
		#region Member declarations

		private readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Name of the log file.
		/// </summary>
		private string _FileName;
		/// <summary>
		/// Version of the log file.
		/// </summary>
		private Version _Version;
		/// <summary>
		/// Number of rows requested per native block read. The row loop reads only element 0 of the
		/// per-row arrays and sizes the sensor buffer as NumberOfSensors times this value, so it
		/// relies on one row per block.
		/// </summary>
		protected static readonly int DataRowBlockSize = 1;
		/// <summary>
		/// Column separator for both export methods. Header lines take the form label;value or
		/// label;value;unit.
		/// </summary>
		protected static readonly string s_ValueSeperator = ";";

		/// <summary>
		/// Creation date without a time of day. Read also uses it as the first calendar day for the
		/// row timestamps.
		/// </summary>
		private DateTime _CreationDate;
		private DateTime _StartTime;

		private string _OperatorName;
		private string _RoadwayID;
		private string _StartLocation;
		private string _Comment;

		private int _Lift;
		/// <summary>
		/// After Read, _LayerThickness, _SampleRate and _RollingRadius hold centimetres, and the
		/// other lengths hold metres. Write converts them back to the file's units.
		/// </summary>
		private double _LayerThickness;
		private double _PavingWidth;
		private double _SampleRate;
		private double _RollingRadius;
		private double _SensorDistance;
		private double _MeasureHeight;
		private int _NumberOfSensors;
		private double _StartStationOffset;
		private double _StationDistance;
		private bool _StationsAscending;

		/// <summary>
		/// Scale applied to each row's distance when _UseDistanceCorrection is set. Read rounds it
		/// to six decimals and replaces zero or negative values with 1.
		/// </summary>
		private double _DistanceCorrectionFactor;


		/// <summary>
		/// Rows built by the last successful Read, or assigned through Data. Read replaces this
		/// list only after every row has been parsed.
		/// </summary>
		private List<ISampleRow> _SampleRows;

		/// <summary>
		/// The value -1 marks a log without station numbering. ExportHeaderToExcel stops before the
		/// station lines while StartStation is negative.
		/// </summary>
		private double _StartStation = -1;
		/// <summary>
		/// True when the header units byte is 1. It selects the conversion branches in Read and
		/// Write.
		/// </summary>
		internal bool _IsMetric = true;

		private double m_SegmentLength = 45.72;

		/// <summary>
		/// Running extremes of the valid sensor temperatures. Read starts them at 10000 and -1000,
		/// so an empty file, or one with only invalid readings, leaves those values in place.
		/// </summary>
		private float _MinTemperature;
		private float _MaxTemperature;

		/// <summary>
		/// During Read this holds the calendar day of the current row and is advanced on each
		/// time-of-day rollover. Afterwards it holds the full UTC time of the last row.
		/// </summary>
		protected DateTime m_LastThermalRowTimeStamp;

		/// <summary>
		/// Raw timestamp of the previous row. It is compared with the next row's timestamp to
		/// detect that the time of day has wrapped past midnight.
		/// </summary>
		protected int m_LastHourMinSec = 0;

		/// <summary>
		/// Holds whether to use the DistanceCorrectionFactor.
		/// </summary>
		internal bool _UseDistanceCorrection;

		/// <summary>
		/// Callbacks given to BeginRead and BeginWrite. Each is replaced by the next call to the
		/// same method and is invoked once the queued work ends, whether it succeeded or failed.
		/// </summary>
		protected StreamingFinishedCallback _LoadingFinishedCallback;
		protected StreamingFinishedCallback _WritingFinishedCallback;
		/// <summary>
		/// Event to indicate a change in the station properties.
		/// </summary>
		public event EventHandler StationsChanged;
		/// <summary>
		/// Raised on the worker thread when the file carries a distance correction factor other
		/// than 1. Read then waits until a handler marks the event args as handled.
		/// </summary>
		public virtual event EventHandler CustomReadEventOccured;

		#endregion

		#region Log file access functions from PaveDataLogger.dll


		#region Init/Exit

		/// <summary>
		/// Each native function returns a status code, and the calling code treats 0 as success.
		/// PDLO_Init opens the file named by the buffer, and the other calls act on that open file
		/// until PDLO_Exit.
		/// </summary>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_Init(Boolean write, StringBuilder fileName, UInt16 fileNameSize);


		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_Exit();

		#endregion

		#region Reading methods

		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_Verify();


		/// <summary>
		/// The native side fills the ref parameters and the string buffers. The buffers must be
		/// preallocated, and Read gives them the capacities noted beside each parameter.
		/// </summary>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_GetHeader(
								ref byte logFileType,
								ref Int32 fileVersion,
								ref Int32 creationDay,
								ref Int32 creationMonth,
								ref Int32 creationYear,
								ref Int32 creationHour,
								ref Int32 creationMinute,
								ref Int32 creationSecond,
								StringBuilder operatorName,     // 20
								StringBuilder paverID,          // 20
								StringBuilder projectID,        // 25
								StringBuilder roadwayID,        // 30
								StringBuilder startLocation,    // 100
								StringBuilder comment,          // 160
								StringBuilder asphaltMixType,   // 20
								ref Int32 lift,
								ref byte unitType,
								ref float layerThickness,
								ref float pavingWidth,
								ref float sampleRate,
								ref Int16 tempRangeMin,
								ref Int16 tempRangeMax,
								ref float wheelDiameter,
								ref float sensorDistance,
								ref float measureHeight,
								ref float sensorAperture,
								ref Int32 numChannels,
								ref Int32 numSensorBars);


		/// <summary>
		/// Writes the editable header fields back. Write passes lengths in the file's units and the
		/// temperature range as whole numbers.
		/// </summary>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_ModifyHeader(
							StringBuilder operatorName,
							StringBuilder paverID,
							StringBuilder roadwayID,
							StringBuilder startLocation,
							StringBuilder comment,
							StringBuilder asphaltMixType,
							byte lift,
							float layerThickness,
							float pavingWidth,
							Int16 tempRangeMin,
							Int16 tempRangeMax,
							float sensorDistance,
							float measureHeight,
							float sensorAperture);


		/// <summary>
		/// Reads numRowsToRead rows, starting at the one-based startIndex, into the caller's
		/// arrays. The count actually read comes back through numRowsToRead, and Read treats status
		/// 104 as the end of the data.
		/// </summary>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_GetSensorDataBlock(
							int startIndex,
							ref Int32 numRowsToRead,
							float[] sensorDataArray,
							float[] latitudeArray,
							float[] longitudeArray,
							float[] distanceArray,
							float[] speedArray,
							Int32[] timeStampArray);


		/// <summary>
		/// Returns number of log rows.
		/// </summary>
		/// <param name="rowCount">Number of log rows.</param>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_GetRowCount(ref Int32 rowCount);

		/// <summary>
		/// Reads the station numbering and the distance correction factor. Read rounds these values
		/// and, for imperial files, converts the lengths to metres.
		/// </summary>
		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_GetStationInfo(
													  ref float startStation,
													  ref float startOffset,
													  ref float stationDistance,
													  ref bool stationsAscending,
													  ref float distanceCorrectionFactor);

		[DllImport("PaveDataLoggerPC.dll",
							CallingConvention = CallingConvention.Cdecl,
							ExactSpelling = true, CharSet = CharSet.Unicode)]
		protected static extern UInt32 PDLO_SetStationInfo(
													  float startStation,
													  float startOffset,
													  float stationDistance,
													  bool stationsAscending,
													  float distanceCorrectionFactor);

		#endregion

		#endregion Log file access functions from PaveDataLogger.dll

		#region Member properties

		/// <summary>
		/// Valid after Read: the UTC date and time of the last parsed row, or midnight of the
		/// creation day when the file had no rows.
		/// </summary>
		public DateTime LastThermalRowTimeStamp
		{
			get { return m_LastThermalRowTimeStamp; }
		}

		/// <summary>
		/// Offset in minutes that both export methods add to timestamps. It is 0 here, so exports
		/// show the stored times unless a subclass overrides it.
		/// </summary>
		protected virtual double GetTimeZoneBias()
		{
			return 0;
		}

		/// <summary>
		/// Worker that BeginRead runs on a thread pool thread. The state argument is the
		/// LogfileStreamingResult that receives progress, completion or the error.
		/// </summary>
		protected virtual void Read(Object state)
		{
			logger.Trace("BEGIN Load LogfileV4Bin (Thread)");
			LogfileStreamingResult asyncResult = state as LogfileStreamingResult;

			try
			{
				// Opens the file for reading. The returned status is only logged; PDLO_Verify
				// below decides whether reading continues.
				UInt32 Result = LogfileV4Bin.PDLO_Init(false, new StringBuilder(_FileName), (UInt16)_FileName.Length);
				logger.Debug("PDLO_Init returned {0}", Result);

				Result = LogfileV4Bin.PDLO_Verify();
				logger.Debug("PDLO_Verify returned {0}", Result);

				// A failed verification closes the file and throws. The catch block below turns
				// the exception into an error on the result.
				if (Result != 0)
				{
					LogfileV4Bin.PDLO_Exit();

					logger.Error(Result.ToString() + " Log file is not valid. Throwing LogfileCurruptedException.");
					throw new LogfileCurruptedException("Verify() error code is " + Result.ToString())
					{
						Source = "LogfileV4Bin"
					};
				}

				logger.Debug("Reading log file header");
				// Get header values.
				byte logFileType = 0;
				Int32 fileVersion = 0;
				Int32 creationDay = 0;
				Int32 creationMonth = 0;
				Int32 creationYear = 0;
				Int32 creationHour = 0;
				Int32 creationMinute = 0;
				Int32 creationSecond = 0;
				StringBuilder operatorName = new StringBuilder(20);
				StringBuilder paverID = new StringBuilder(20);
				StringBuilder projectID = new StringBuilder(25);
				StringBuilder roadwayID = new StringBuilder(30);
				StringBuilder startLocation = new StringBuilder(100);
				StringBuilder comment = new StringBuilder(160);
				StringBuilder asphaltType = new StringBuilder(20);
				Int32 lift = 0;
				byte units = 0;
				float layerThickness = 0;
				float pavingWidth = 0;
				float sampleRate = 0;
				Int16 tempRangeMin = 0;
				Int16 tempRangeMax = 0;
				float wheelDiameter = 0;
				float sensorDistance = 0;
				float measureHeight = 0;
				float sensorAperture = 0;
				Int32 numberOfChannels = 0;
				Int32 numberOfSensors = 0;
				Result = LogfileV4Bin.PDLO_GetHeader(
								ref logFileType,
								ref fileVersion,
								ref creationDay,
								ref creationMonth,
								ref creationYear,
								ref creationHour,
								ref creationMinute,
								ref creationSecond,
								operatorName,
								paverID,
								projectID,
								roadwayID,
								startLocation,
								comment,
								asphaltType,
								ref lift,
								ref units,
								ref layerThickness,
								ref pavingWidth,
								ref sampleRate,
								ref tempRangeMin,
								ref tempRangeMax,
								ref wheelDiameter,
								ref sensorDistance,
								ref measureHeight,
								ref sensorAperture,
								ref numberOfChannels,
								ref numberOfSensors);

				logger.Debug("PDLO_GetHeader returned {0}", Result);

				if (Result != 0)
				{
					LogfileV4Bin.PDLO_Exit();

					logger.Error(Result.ToString() + " PDLO_GetHeader failed. Throwing LogfileCurruptedException.");
					throw new LogfileCurruptedException("PDLO_GetHeader() error code is " + Result.ToString())
					{
						Source = "LogfileV4Bin"
					};
				}

				// The DateTime constructor throws for an out-of-range day, month or time. That
				// exception is reported through the result like any other failure.
				_CreationDate = new DateTime(creationYear, creationMonth, creationDay);
				_StartTime = new DateTime(creationYear, creationMonth, creationDay, creationHour, creationMinute, creationSecond);
				_OperatorName = operatorName.ToString();
				_RoadwayID = roadwayID.ToString();
				_StartLocation = startLocation.ToString();
				_Comment = comment.ToString();
				_Lift = lift;
				// Units byte 1 means metric; any other value is treated as imperial.
				_IsMetric = ((units == 1) ? true : false);
				_LayerThickness = layerThickness;
				_PavingWidth = pavingWidth;
				_SampleRate = sampleRate;
				_RollingRadius = wheelDiameter;
				_SensorDistance = sensorDistance;
				_MeasureHeight = measureHeight;
				// The sensor aperture is stored on the SampleSpot type rather than on this log, so
				// every reader of SampleSpot.OpenAngle sees the last loaded value.
				SampleSpot.OpenAngle = sensorAperture;
				_NumberOfSensors = numberOfSensors;

				// Metric files store these three lengths in metres; multiplying by 100 gives
				// centimetres. For example, a layer thickness of 0.05 becomes 5.
				if (_IsMetric)
				{
					_SampleRate *= 100;
					_RollingRadius *= 100;
					_LayerThickness *= 100;
				}

				// Get number of sampling rows in file.
				Int32 numberOfRows = 0;
				// The row count is used only for the progress percentage and the log messages. The
				// row loop runs until the native reader reports the end of the data.
				LogfileV4Bin.PDLO_GetRowCount(ref numberOfRows);

				float startStation = 0;
				float startOffset = 0;
				float stationDistance = 0;
				bool ascending = false;
				float distCorrFactor = 0.0f;
				Result = LogfileV4Bin.PDLO_GetStationInfo(ref startStation, ref startOffset, ref stationDistance, ref ascending, ref distCorrFactor);

				if (Result != 0)
				{
					LogfileV4Bin.PDLO_Exit();
					logger.Error(Result.ToString() + "PDLO_GetStationInfo failed. Throwing LogfileCurruptedException.");
					throw new LogfileCurruptedException("PDLO_GetStationInfo() error code is " + Result.ToString())
					{
						Source = "LogfileV4Bin"
					};
				}

				// The factor is rounded to six decimals. A zero or negative factor falls back to
				// 1, which also suppresses the correction prompt below.
				_DistanceCorrectionFactor = Math.Round(distCorrFactor, 6);

				if (_DistanceCorrectionFactor <= 0)
				{
					_DistanceCorrectionFactor = 1.00;
				}

				_StartStationOffset = Math.Round(startOffset, 2);
				_StartStation = Math.Round(startStation, 2);
				_StationDistance = Math.Round(stationDistance, 2);
				_StationsAscending = ascending;

				// Converts imperial values to the metric units held in memory. Inch values times
				// 2.54 give centimetres, and foot values divided by 3.2808399 give metres, so a 12
				// ft paving width becomes about 3.66 m. StartStation is a station number and stays
				// unchanged.
				if (!_IsMetric)
				{
					_LayerThickness *= 2.54;
					_MeasureHeight /= 3.2808399;
					_PavingWidth /= 3.2808399;
					_RollingRadius *= 2.54;
					_SampleRate *= 2.54;
					_SensorDistance /= 3.2808399;
					_StartStationOffset /= 3.2808399;
					_StationDistance /= 3.2808399;
				}

				logger.Debug("                FileName = {0}", _FileName);
				logger.Debug("                 Version = {0}", _Version);
				logger.Debug("            CreationDate = {0}", _CreationDate);
				logger.Debug("               StartTime = {0}", _StartTime);
				logger.Debug("            OperatorName = {0}", _OperatorName);
				logger.Debug("               RoadwayID = {0}", _RoadwayID);
				logger.Debug("           StartLocation = {0}", _StartLocation);
				logger.Debug("                 Comment = {0}", _Comment);
				logger.Debug("                    Lift = {0}", _Lift);
				logger.Debug("          LayerThickness = {0}", _LayerThickness);
				logger.Debug("             PavingWidth = {0}", _PavingWidth);
				logger.Debug("              SampleRate = {0}", _SampleRate);
				logger.Debug("           RollingRadius = {0}", _RollingRadius);
				logger.Debug("          SensorDistance = {0}", _SensorDistance);
				logger.Debug("           MeasureHeight = {0}", _MeasureHeight);
				logger.Debug("         NumberOfSensors = {0}", _NumberOfSensors);
				logger.Debug("            StartStation = {0}", _StartStation);
				logger.Debug("      StartStationOffset = {0}", _StartStationOffset);
				logger.Debug("         StationDistance = {0}", _StationDistance);
				logger.Debug("       StationsAscending = {0}", _StationsAscending);
				logger.Debug("DistanceCorrectionFactor = {0}", _DistanceCorrectionFactor);

				// The user is asked only when a factor other than 1 is stored and a handler is
				// attached. Otherwise _UseDistanceCorrection keeps its previous value.
				if (_DistanceCorrectionFactor != 1.00 && CustomReadEventOccured != null)
				{
					//Let the user know that he needs to make a decission.
					logger.Debug("  DistanceCorrectionFactor is {0}. Firing CustomReadEventOccured.", _DistanceCorrectionFactor);
					var e = new CustomStreamingEventArgs.DistanceCorrectionEventArgs(_DistanceCorrectionFactor);

					CustomReadEventOccured(this, e);
					// Polls every 100 ms on the worker thread. Loading continues only after a
					// handler, possibly on another thread, sets Handled, so the read waits for as
					// long as Handled stays false.
					while (e.Handled == false)
					{
						//Waiting for user answer.
						Thread.Sleep(100);
					}

					_UseDistanceCorrection = e.UseDistanceCorrection;
				}
				logger.Debug("Reading log file data");
				List<ISampleRow> sampleRows = new List<ISampleRow>();

				// These buffers are allocated once and reused for every row read by the loop.
				float[] sensorValues = new float[_NumberOfSensors * DataRowBlockSize];
				float[] lattitudeValues = new float[DataRowBlockSize];
				float[] longitudeValues = new float[DataRowBlockSize];
				float[] distanceValues = new float[DataRowBlockSize];
				float[] speedValues = new float[DataRowBlockSize];
				Int32[] timestampValues = new Int32[DataRowBlockSize];
				// Native row indices are one-based, and startIndex also becomes each SampleRow's
				// index.
				int startIndex = 1;
				// Sentinels outside the plausible temperature range, so the first valid reading
				// replaces both.
				_MinTemperature = 10000f;
				_MaxTemperature = -1000f;
				SampleRow lastThermalRow = null;
				// Row dates start at midnight of the creation day.
				m_LastThermalRowTimeStamp = new DateTime(_CreationDate.Year, _CreationDate.Month, _CreationDate.Day);
				m_LastHourMinSec = 0;
				while (true)
				{
					int numRowsToRead = DataRowBlockSize;
					Result = LogfileV4Bin.PDLO_GetSensorDataBlock(startIndex, ref numRowsToRead,
												sensorValues,
												lattitudeValues, longitudeValues,
												distanceValues, speedValues,
												timestampValues);

					// Status 104 ends the loop normally. Any other non-zero status aborts the
					// whole read, and previously loaded rows stay in place because _SampleRows is
					// replaced only after the loop.
					if (Result == 104)
					{
						// no more values in file.
						break;
					}
					else if (Result != 0)
					{
						logger.Debug("{0} of {1} data rows parsed.", sampleRows.Count, numberOfRows);
						throw new LogfileCurruptedException("Error " + Result.ToString() + " occured during loading binary log file.");
					}

					// Imperial rows are converted to metric: distance and speed are multiplied by
					// 0.3048 to turn feet into metres, and temperatures go from Fahrenheit to
					// Celsius, so 212 becomes 100. In both branches, readings at or below -100
					// after conversion are left out of the minimum and maximum.
					if (_IsMetric == false)
					{
						//Convert all values to metric (our sample will do it themselfs).
						distanceValues[0] *= 0.3048F;
						speedValues[0] *= 0.3048F;
						for (int j = 0; j < sensorValues.Length; j++)
						{
							sensorValues[j] = (sensorValues[j] - 32) / 1.8F;
							if (sensorValues[j] > -100)
							{
								_MinTemperature = Math.Min(_MinTemperature, sensorValues[j]);
								_MaxTemperature = Math.Max(_MaxTemperature, sensorValues[j]);
							}
						}
					}
					else
					{
						for (int j = 0; j < sensorValues.Length; j++)
						{
							if (sensorValues[j] > -100)
							{
								_MinTemperature = Math.Min(_MinTemperature, sensorValues[j]);
								_MaxTemperature = Math.Max(_MaxTemperature, sensorValues[j]);
							}
						}
					}

					// A timestamp smaller than the previous row's means the time of day has
					// wrapped, so the row date moves to the next day. The first row is compared
					// with 0 and never advances the date.
					if (timestampValues[0] - m_LastHourMinSec < 0)
					{
						m_LastThermalRowTimeStamp = m_LastThermalRowTimeStamp.AddDays(1);
					}
					m_LastHourMinSec = timestampValues[0];

					SampleRow thermalRow = new SampleRow(startIndex);
					lastThermalRow = thermalRow;
					thermalRow.CreateSampleSpots(sensorValues);

					// The correction multiplies the raw distance; for example, 100 m with a factor
					// of 1.02 becomes 102 m.
					if (_UseDistanceCorrection)
					{
						thermalRow.SetDistance(distanceValues[0] * _DistanceCorrectionFactor);
					}
					else
					{
						thermalRow.SetDistance(distanceValues[0]);
					}

					thermalRow.SetGPS(longitudeValues[0], lattitudeValues[0]);
					thermalRow.SetSpeed(speedValues[0]);
					thermalRow.SetTimeStamp(timestampValues[0]);

					// Combines the tracked calendar day with the row's time of day and marks the
					// result as UTC. The date does not come from the row itself.
					var myUtcTime = new DateTime(m_LastThermalRowTimeStamp.Year, m_LastThermalRowTimeStamp.Month, m_LastThermalRowTimeStamp.Day, thermalRow.TimeStamp.Hours, thermalRow.TimeStamp.Minutes, thermalRow.TimeStamp.Seconds, thermalRow.TimeStamp.Milliseconds, DateTimeKind.Utc);

					thermalRow.SetUtcDateTime(myUtcTime);

					sampleRows.Add(thermalRow);

					// Percentage of rows consumed so far. For example, startIndex 50 with one row
					// read in a 200-row file gives 25.
					asyncResult.SetProgressPercentage((int)((double)((startIndex + numRowsToRead) - 1) / (double)numberOfRows * 100));

					// Read next row.
					startIndex += numRowsToRead;
				}

				this._SampleRows = sampleRows;

				// Keeps the tracked day and takes the time of day of the last row, so
				// LastThermalRowTimeStamp becomes the last row's full UTC time.
				if (lastThermalRow != null)
				{
					m_LastThermalRowTimeStamp = new DateTime(m_LastThermalRowTimeStamp.Year,
																										m_LastThermalRowTimeStamp.Month,
																										m_LastThermalRowTimeStamp.Day,
																										lastThermalRow.TimeStamp.Hours,
																										lastThermalRow.TimeStamp.Minutes,
																										lastThermalRow.TimeStamp.Seconds,
																										lastThermalRow.TimeStamp.Milliseconds,
																										DateTimeKind.Utc);
				}
				logger.Debug("{0} of {1} data rows parsed.", this._SampleRows.Count, numberOfRows);
				asyncResult.SetProgressPercentage(100);
				asyncResult.SetIsFinished(true);
			}
			catch (Exception exp)
			{
				// Every failure, including the corruption exceptions thrown above, ends here. It
				// is handed to the result instead of propagating out of the thread pool work item.
				logger.Error(exp, "Could not read logfile");

				if (asyncResult != null)
				{
					asyncResult.SetError(exp);
				}
			}
			finally
			{
				// Closes the native file whether reading succeeded or failed.
				LogfileV4Bin.PDLO_Exit();
			}

			// The callback runs on the worker thread after the file is closed, for both successful
			// and failed reads.
			if (_LoadingFinishedCallback != null)
			{
				_LoadingFinishedCallback(asyncResult);
			}
			logger.Trace("END Load LogfileV4Bin");
		}

		/// <summary>
		/// Worker that BeginWrite runs. It updates only the header and station info of the existing
		/// file named by FileName; sample rows are not written.
		/// </summary>
		protected virtual void Write(Object state)
		{
			logger.Trace("BEGIN Write LogfileV4Bin (Thread).");
			LogfileStreamingResult asyncResult = state as LogfileStreamingResult;

			try
			{
				UInt32 Result = LogfileV4Bin.PDLO_Init(false, new StringBuilder(_FileName), (UInt16)_FileName.Length);

				logger.Debug("  PDLO_Init returned {0}", Result);

				// Header strings come from the current property values. Paver ID and asphalt mix
				// type are written as empty strings.
				StringBuilder operatorName = new StringBuilder(_OperatorName);
				StringBuilder paverID = new StringBuilder("");
				StringBuilder roadwayID = new StringBuilder(_RoadwayID);
				StringBuilder startLocation = new StringBuilder(_StartLocation);
				StringBuilder comment = new StringBuilder(_Comment);
				StringBuilder asphaltMixType = new StringBuilder("");

				// Metric files get the thickness back in metres (5 cm becomes 0.05). Imperial
				// files get the thickness in inches (2.54 cm becomes 1), and the width, measure
				// height and sensor distance in feet by multiplying by 3.2808399. In both
				// branches, MinTemperature and MaxTemperature are truncated to Int16.
				if (_IsMetric == true)
				{
					Result = LogfileV4Bin.PDLO_ModifyHeader(operatorName, paverID, roadwayID, startLocation, comment, asphaltMixType, (byte)this._Lift,
																	(float)(this._LayerThickness / 100), (float)(this._PavingWidth), (Int16)(this._MinTemperature), (Int16)(this._MaxTemperature),
																	(float)(this._SensorDistance), (float)(this._MeasureHeight), 5.71f);
				}
				else
				{
					//When not metric values are set in inch.
					Result = LogfileV4Bin.PDLO_ModifyHeader(operatorName, paverID, roadwayID, startLocation, comment, asphaltMixType, (byte)this._Lift,
																	(float)(this._LayerThickness / 2.54), (float)(this._PavingWidth * 3.2808399), (Int16)(this._MinTemperature), (Int16)(this._MaxTemperature),
																	(float)(this._SensorDistance * 3.2808399), (float)(this._MeasureHeight * 3.2808399), 5.71f);
				}

				logger.Debug("  PDLO_ModifyHeader returned {0}", Result);
				// A non-zero status throws. The catch block reports it on the result, and the
				// finally block still closes the file.
				if (Result != 0)
				{
					logger.Error(Result.ToString() + "  Log file header could not be modified.");
					throw new LogfileLoadingException("Could not modify log file.");
				}

				// For imperial files, station offset and station distance are converted back to
				// feet. StartStation and the correction factor are written unchanged.
				if (_IsMetric == true)
				{
					Result = LogfileV4Bin.PDLO_SetStationInfo((float)this._StartStation, (float)this._StartStationOffset, (float)this._StationDistance,
																	this._StationsAscending, (float)this._DistanceCorrectionFactor);
				}
				else
				{
					Result = LogfileV4Bin.PDLO_SetStationInfo((float)this._StartStation, (float)(this._StartStationOffset * 3.2808399), (float)(this._StationDistance * 3.2808399),
																	 this._StationsAscending, (float)this._DistanceCorrectionFactor);
				}

				logger.Debug("  PDLO_SetStationInfo returned {0}", Result);
				if (Result != 0)
				{
					logger.Error(Result.ToString() + "  PDLO_SetStationInfo failed.");
					throw new LogfileLoadingException("Could not modify log file.");
				}

				// Completion is reported only after both native updates have succeeded.
				asyncResult.SetProgressPercentage(100);
				asyncResult.SetIsFinished(true);
			}
			catch (Exception exp)
			{
				logger.Error(exp, "Could not write logfile");
				asyncResult.SetError(exp);
			}
			finally
			{
				LogfileV4Bin.PDLO_Exit();
			}

			logger.Trace("  Calling WritingFinishedCallback.");
			if (_WritingFinishedCallback != null)
			{
				_WritingFinishedCallback(asyncResult);
			}
			logger.Trace("END Write LogfileV4Bin.");

		}

		#endregion

		
		#region ILogfileV4 Members

		/// <summary>
		/// Gets or sets the data contained in the log file.
		/// </summary>
		public List<ISampleRow> Data
		{
			// Returns the list itself, so changes made by callers affect what the export methods
			// write.
			get { return this._SampleRows; }
			set { this._SampleRows = value; }
		}

		/// <summary>
		/// Gets or sets the estimated minimum temperature.
		/// </summary>
		public float MinTemperature
		{
			get { return this._MinTemperature; }
			set { this._MinTemperature = value; }
		}

		/// <summary>
		/// Gets or sets the estimated maximum temperature.
		/// </summary>
		public float MaxTemperature
		{
			get { return this._MaxTemperature; }
			set { this._MaxTemperature = value; }
		}

		/// <summary>
		/// Gets or sets the creation date.
		/// </summary>
		public DateTime CreationDate
		{
			get { return this._CreationDate; }
			set { this._CreationDate = value; }
		}

		/// <summary>
		/// Gets or sets the start time of logging.
		/// </summary>
		public DateTime StartTime
		{
			get { return this._StartTime; }
			set { this._StartTime = value; }
		}

		/// <summary>
		/// Gets or sets the operator's name.
		/// </summary>
		public string OperatorName
		{
			get { return this._OperatorName; }
			set { this._OperatorName = value; }
		}

		/// <summary>
		/// Gets or sets the roadway ID.
		/// </summary>
		public string RoadwayID
		{
			get { return this._RoadwayID; }
			set { this._RoadwayID = value; }
		}

		/// <summary>
		/// Gets or sets the start location.
		/// </summary>
		public string StartLocation
		{
			get { return this._StartLocation; }
			set { this._StartLocation = value; }
		}

		/// <summary>
		/// Gets or sets a comment.
		/// </summary>
		public string Comment
		{
			get { return this._Comment; }
			set { this._Comment = value; }
		}

		/// <summary>
		/// Gets or sets the lift.
		/// </summary>
		public int Lift
		{
			get { return this._Lift; }
			set { this._Lift = value; }
		}

		/// <summary>
		/// Gets or sets the layer thickness (in cm or inch).
		/// </summary>
		public double LayerThickness
		{
			get { return this._LayerThickness; }
			set { this._LayerThickness = value; }
		}

		/// <summary>
		/// Gets or sets the paving width (in cm or inch).
		/// </summary>
		public double PavingWidth
		{
			get { return this._PavingWidth; }
			set { this._PavingWidth = value; }
		}

		/// <summary>
		/// Gets or sets the sample rate (in cm or inch).
		/// </summary>
		public double SampleRate
		{
			get { return this._SampleRate; }
			set { this._SampleRate = value; }
		}

		/// <summary>
		/// Gets or sets the rolling radius (in cm or inch) of the paver.
		/// </summary>
		public double RollingRadius
		{
			get { return this._RollingRadius; }
			set { this._RollingRadius = value; }
		}

		/// <summary>
		/// Gets or sets the distance between sensors (in cm or inch) on the paver.
		/// </summary>
		public double SensorDistance
		{
			get { return this._SensorDistance; }
			set { this._SensorDistance = value; }
		}

		/// <summary>
		/// Gets or sets the measure height (in cm or inch) of the paver.
		/// </summary>
		public double MeasureHeight
		{
			get { return this._MeasureHeight; }
			set { this._MeasureHeight = value; }
		}

		public int NumberOfSensors
		{
			get { return this._NumberOfSensors; }
			set { this._NumberOfSensors = value; }

		}

		public double StartStation
		{
			get { return this._StartStation; }
			set
			{
				// Setting the same value is ignored, so StationsChanged fires only on a real
				// change. The other station setters follow the same pattern.
				if (value == this._StartStation)
				{
					return;
				}
				this._StartStation = value;
				if (this.StationsChanged != null)
				{
					this.StationsChanged(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Gets or sets the start station offset (in cm or inch).
		/// </summary>
		public double StartStationOffset
		{
			get { return this._StartStationOffset; }
			set
			{
				if (value == this._StartStationOffset)
				{
					return;
				}
				this._StartStationOffset = value;
				if (this.StationsChanged != null)
				{
					this.StationsChanged(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Gets or sets the station distance (in cm or inch).
		/// </summary>
		public double StationDistance
		{
			get { return this._StationDistance; }
			set
			{
				if (value == this._StationDistance)
				{
					return;
				}
				this._StationDistance = value;
				if (this.StationsChanged != null)
				{
					this.StationsChanged(this, EventArgs.Empty);
				}
			}
		}

		public bool StationsAscending
		{
			get { return this._StationsAscending; }
			set
			{
				if (value == this._StationsAscending)
				{
					return;
				}
				this._StationsAscending = value;
				if (this.StationsChanged != null)
				{
					this.StationsChanged(this, EventArgs.Empty);
				}
			}
		}

		public double SegmentLength
		{
			get { return this.m_SegmentLength; }
			set { m_SegmentLength = value; }
		}

		/// <summary>
		/// Changing the factor here does not rescale rows already loaded, because Read applied it
		/// to each distance at load time.
		/// </summary>
		public double DistanceCorrectionFactor
		{
			get { return _DistanceCorrectionFactor; }
			set { _DistanceCorrectionFactor = value; }
		}
		/// <summary>
		/// Returns the station value for the given distance.
		/// </summary>
		/// <param name="distance">Distance value for which the station should be returned.</param>
		public double GetStation(double distance)
		{
			// Station = StartStation ± (distance − StartStationOffset) / StationDistance. For
			// example, a start of 10, an offset of 5, a station distance of 100 and a distance of
			// 255 give 12.5 ascending and 7.5 descending. A StationDistance of 0 produces infinity
			// or NaN, not an exception.
			double dir = this._StationsAscending ? 1 : -1;

			dir *= (double)((distance - this._StartStationOffset) / this._StationDistance);

			dir = this._StartStation + dir;

			return dir;
		}

		/// <summary>
		/// Writes one label;value line per header field. Lengths are converted to the caller's
		/// units, with the unit name as a third column, and the station lines follow only when
		/// StartStation is not negative.
		/// </summary>
		public virtual void ExportHeaderToExcel(StreamWriter sw, IUnits units)
		{
			// The stored date ticks are relabelled as local time without any conversion, then
			// shifted by GetTimeZoneBias minutes.
			DateTime creationDate = CreationDate;
			//Transform UTC creation date to local time.
			creationDate = new DateTime(creationDate.Ticks, DateTimeKind.Local);
			DateTime myCreationLocalTimeStamp = creationDate.AddMinutes(GetTimeZoneBias());

			DateTime startTime = StartTime;
			//Transform UTC start time to local time.
			startTime = new DateTime(startTime.Ticks, DateTimeKind.Local);
			DateTime myStartLocalTimeStamp = startTime.AddMinutes(GetTimeZoneBias());

			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_FileName") + s_ValueSeperator + Path.GetFileName(this.FileName));
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_CreationDate") + s_ValueSeperator + myCreationLocalTimeStamp.ToLongDateString());
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_Version") + s_ValueSeperator + this.Version);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_Comment") + s_ValueSeperator + this.Comment);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_OperatorName") + s_ValueSeperator + this.OperatorName);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_RoadwayID") + s_ValueSeperator + this.RoadwayID);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StartLocation") + s_ValueSeperator + this.StartLocation);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StartTime") + s_ValueSeperator + myStartLocalTimeStamp.ToShortTimeString());
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_Lift") + s_ValueSeperator + this.Lift.ToString());
			// PavingWidth and MeasureHeight are converted as high distances, and thickness, sample
			// rate and rolling radius as low distances, matching the metres and centimetres they
			// hold after Read.
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_PavingWidth") + s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.PavingWidth).ToString("0.00") + s_ValueSeperator + units.HighDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_MeasureHeight") + s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.MeasureHeight).ToString("0.00") + s_ValueSeperator + units.HighDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_LayerThickness") + s_ValueSeperator + units.ConvertLowDistanceToCurrent(this.LayerThickness).ToString("0.00") + s_ValueSeperator + units.LowDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_SampleRate") + s_ValueSeperator + units.ConvertLowDistanceToCurrent(this.SampleRate).ToString("0.00") + s_ValueSeperator + units.LowDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_RollingRadius") + s_ValueSeperator + units.ConvertLowDistanceToCurrent(this.RollingRadius).ToString("0.00") + s_ValueSeperator + units.LowDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_NumberOfSensors") + s_ValueSeperator + NumberOfSensors.ToString());

			// A negative StartStation, such as the initial -1, means the log has no station
			// numbering, so the station lines are skipped.
			if (this.StartStation < 0)
			{
				return;
			}

			// The start station is printed as a whole number, so 12.6 prints as 13.
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StartStationNumber") + s_ValueSeperator + this.StartStation.ToString("0"));
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StationDistance") + s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.StationDistance).ToString("0.00") + s_ValueSeperator + units.HighDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StartStationOffset") + s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.StartStationOffset).ToString("0.00") + s_ValueSeperator + units.HighDistance);
			sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV4_StationsAscending") + s_ValueSeperator + (this.StationsAscending ? Strings.Strings.GetInstance().GetString("Ascending") : Strings.Strings.GetInstance().GetString("Descending")));
		}

		/// <summary>
		/// Writes a header line with one column per sensor, then one line per row. The column order
		/// here must match the row layout built below.
		/// </summary>
		public virtual void ExportThermalRowsToExcel(StreamWriter sw, IUnits units)
		{
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_DataIndex") + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_Distance") + " [" + units.HighDistance + "]" + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_Speed") + " [" + units.LowSpeed + "]" + s_ValueSeperator);

			sw.Write(Strings.Strings.GetInstance().GetString("CSV_TimeStamp") + s_ValueSeperator);

			sw.Write(Strings.Strings.GetInstance().GetString("CSV_GPSLongitude") + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_GPSLatitude") + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_GPSQuality") + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_GPSSatCount") + s_ValueSeperator);
			sw.Write(Strings.Strings.GetInstance().GetString("CSV_Sensor") + " 1 " + units.Degree + " (" + Strings.Strings.GetInstance().GetString("CSV_OuterLeft") + ")" + s_ValueSeperator);
			// Sensor 1 is labelled as outer left, and the rest are numbered up to NumberOfSensors.
			// Each row writes one column per spot, so the columns line up only when every row has
			// that many spots.
			for (int i = 2; i <= NumberOfSensors; i++)
			{
				sw.Write(Strings.Strings.GetInstance().GetString("CSV_Sensor") + " " + i + " " + units.Degree + s_ValueSeperator);
			}
			sw.WriteLine();

			for (int dataIndex = 0; dataIndex < this.Data.Count; dataIndex++)
			{
				StringBuilder fullRowText = new StringBuilder();

				// Each element of Data must be a SampleRow, otherwise this cast throws
				// InvalidCastException. Null entries produce no line.
				SampleRow thermalRow = (SampleRow)this.Data[dataIndex];
				if (thermalRow != null)
				{
					fullRowText.Append(dataIndex + 1);
					fullRowText.Append(s_ValueSeperator);
					fullRowText.Append(units.ConvertHighDistanceToCurrent(thermalRow.Distance).ToString("0.00"));
					fullRowText.Append(s_ValueSeperator);
					// Speed is multiplied by 100 before the low-distance conversion and is printed
					// without decimals.
					fullRowText.Append(units.ConvertLowDistanceToCurrent(thermalRow.Speed * 100).ToString("0"));
					fullRowText.Append(s_ValueSeperator);


					// Adds the GetTimeZoneBias minutes to the row's time of day. The result is
					// written without zero padding, so 7:05:03 appears as 7:5:3.
					TimeSpan timeStamp = thermalRow.TimeStamp.Add(TimeSpan.FromMinutes(GetTimeZoneBias()));

					fullRowText.Append(String.Format("{0}:{1}:{2}",
																						 timeStamp.Hours,
																						 timeStamp.Minutes,
																						 timeStamp.Seconds));
					fullRowText.Append(s_ValueSeperator);
					fullRowText.Append(thermalRow.GPSLongitude.ToString("0.00000000"));
					fullRowText.Append(s_ValueSeperator);
					fullRowText.Append(thermalRow.GPSLatitude.ToString("0.00000000"));
					fullRowText.Append(s_ValueSeperator);

					// Quality and satellite count are written only for positions that carry them.
					// Quality is divided by 10, so 85 prints as 8.5.
					GPSPositionWithQuality myGPSPositionWithQuality = thermalRow.GPSPosition as GPSPositionWithQuality;
					if (myGPSPositionWithQuality != null) //we want it with the Stat.
					{
						fullRowText.Append((myGPSPositionWithQuality.SignalQuality / 10.0).ToString("0.0"));
						fullRowText.Append(s_ValueSeperator);
						fullRowText.Append(myGPSPositionWithQuality.SatelliteCount);
						fullRowText.Append(s_ValueSeperator);
					}
					else
					{
						fullRowText.Append(Strings.Strings.GetInstance().GetString("Unknown"));
						fullRowText.Append(s_ValueSeperator);
						fullRowText.Append(Strings.Strings.GetInstance().GetString("Unknown"));
						fullRowText.Append(s_ValueSeperator);
					}

					if (thermalRow.Spots != null)
					{
						for (int i = 0; i < thermalRow.Spots.Length; i++)
						{
							// A reading is treated as invalid when its value times 10, truncated
							// to short, equals ThermalRow.InvalidIRValue. Invalid readings are
							// printed as the localized Invalid text.
							if ((short)(thermalRow.Spots[i].IRValue * 10) != ThermalRow.InvalidIRValue)
							{
								fullRowText.Append(units.ConvertDegreesToCurrent(thermalRow.Spots[i].IRValue).ToString("0.0"));
							}
							else
							{
								fullRowText.Append(Strings.Strings.GetInstance().GetString("Invalid"));
							}

							fullRowText.Append(s_ValueSeperator);
						}
					}

					sw.WriteLine(fullRowText.ToString());
				}
			}
		}

		/// <summary>
		/// This export method and the next one are virtual and write nothing in this class.
		/// </summary>
		public virtual void ExportSingleIRValuesToExcel(System.IO.StreamWriter sw, TELVORIX.PaveIR.PPM.SDK.IUnits units)
		{
		}

		public virtual void ExportWeatherDataToExcel(System.IO.StreamWriter sw, TELVORIX.PaveIR.PPM.SDK.IUnits units)
		{
		}

		#endregion

		#region ILogfile Members

		/// <summary>
		/// Gets or sets the filename.
		/// </summary>
		public string FileName
		{
			get { return this._FileName; }
			set { this._FileName = value; }
		}

		/// <summary>
		/// Gets or sets the logfile version.
		/// </summary>
		public Version Version
		{
			get { return this._Version; }
			set { this._Version = value; }
		}

		#endregion

		#region ILogfileStreaming Members

		/// <summary>
		/// Returns at once while the read runs on a thread pool thread and reports through the
		/// returned result and the callback. Starting a second read before the first ends replaces
		/// the stored callback, so both reads then invoke the newer one.
		/// </summary>
		public LogfileStreamingResult BeginRead(StreamingFinishedCallback cb)
		{
			LogfileStreamingResult loadingResult = new LogfileStreamingResult(this);

			_LoadingFinishedCallback = cb;

			ThreadPool.QueueUserWorkItem(Read, loadingResult);

			return loadingResult;
		}

		/// <summary>
		/// Works like BeginRead but for writing. The properties must already hold the values to
		/// save, in the in-memory metric units.
		/// </summary>
		public LogfileStreamingResult BeginWrite(StreamingFinishedCallback cb)
		{
			LogfileStreamingResult writingResult = new LogfileStreamingResult(this);

			_WritingFinishedCallback = cb;

			ThreadPool.QueueUserWorkItem(Write, writingResult);

			return writingResult;
		}
		#endregion
	}
}
