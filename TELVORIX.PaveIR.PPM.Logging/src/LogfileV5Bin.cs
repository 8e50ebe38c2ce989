/*
 * Loads a version-5 binary log file through native PDLO functions, filling header, station,
 * ignored-sensor and sample-row properties of the inherited log file model. Read takes a
 * LogfileStreamingResult as its state and calls Init, Verify, GetHeader, GetRowCount,
 * GetStationInfo and GetSensorMask in turn. It then calls GetSensorDataBlock repeatedly until
 * NoMoreDataRows, with PDLO_Exit in a finally block and the finish callback afterwards. Imperial
 * header and row values are converted to metric. When the distance correction factor is not 1 and
 * someone subscribed, Read blocks until the subscriber decides whether row distances are scaled.
 * ExportHeaderToExcel appends the ignored sensors to the base header export.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using TELVORIX.PaveIR.PPM.SDK;
using TELVORIX.PaveIR.PPM.SDK.Exceptions;
using TELVORIX.PaveIR.PPM.Strings;
using SerTypes;
using NLog;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Represents Logfile version 5 data struct
    /// </summary>
    [DebuggerDisplay("LogfileV5Bin (file version = {Version})")]
    public class LogfileV5Bin : LogfileV4Bin, ILogfileV5
    {
        /// <summary>
        /// Returns a bit mask of all sensors which were not ignored 
        /// </summary>
        [DllImport("PaveDataLoggerPC.dll",
            EntryPoint = "PDLO_GetSensorMask",
            ExactSpelling = true,
            CallingConvention = CallingConvention.Cdecl,
            CharSet = CharSet.Unicode)]
        private static extern uint PDLO_GetSensorMask(ref uint sensorMask);

        /// <summary>
        /// Status from PDLO_GetSensorDataBlock that Read treats as the normal end of data, leaving
        /// the loop instead of throwing.
        /// </summary>
        private const uint NoMoreDataRows = 104;

        /// <summary>
        /// Zero-based indices of ignored sensors, rebuilt from the native sensor mask on each Read.
        /// </summary>
        private List<ISensorOffMat> _SensorsOffMat;
        public List<ISensorOffMat> SensorsOffMat { get { return _SensorsOffMat; } set { _SensorsOffMat = value; } }

        readonly private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        #region ILogfileStreaming Member

        /// <summary>
        /// Raised by Read with a DistanceCorrectionEventArgs when the correction factor differs
        /// from 1; the handler must eventually set Handled, or Read keeps waiting.
        /// </summary>
        public override event EventHandler CustomReadEventOccured;

        #endregion

        #region Override base class

        /// <summary>
        /// Load LogfileV5Bin from file
        /// </summary>
        /// <param name="state"></param>
        protected override void Read(object state)
        {
            logger.Trace("BEGIN Load LogfileV5Bin (Thread)");

            // Progress, completion and any error of the load are reported through this result
            // object.
            LogfileStreamingResult result = state as LogfileStreamingResult;
            try
            {
                // call the init
                uint errorCode = LogfileV4Bin.PDLO_Init(false,
                                                new StringBuilder(FileName), (ushort)FileName.Length);
                logger.Debug("PDLO_Init returned {0}", errorCode);
                
                
                // Verify must succeed before header or data access; on failure the native library
                // is closed and the exception goes to the catch below.
                errorCode = LogfileV4Bin.PDLO_Verify();

                logger.Debug("PDLO_Verify returned {0}", errorCode);
                if (errorCode != (uint)PDLOErrorsFileContents.NoError)
                {
                    LogfileV4Bin.PDLO_Exit();

                    logger.Error((int)errorCode + " Log file is not valid. Throwing LogfileCurruptedException.");
                    throw new LogfileCurruptedException("Verify() error code is " + errorCode.ToString())
                    {
                        Source = "LogfileV5Bin"
                    };
                }
                // read header
                logger.Debug("Reading log file header");


                
                // Receive buffers for PDLO_GetHeader; each StringBuilder capacity sets how much
                // text the marshalled call can return.
                byte headerType = 0;
                int headerNumber = 0;
                int day = 0, month = 0, year = 0, hour = 0, minute = 0, second = 0;
                StringBuilder inspector = new StringBuilder(20);
                StringBuilder machine = new StringBuilder(20);
                StringBuilder client = new StringBuilder(25);
                StringBuilder roadwayid = new StringBuilder(30);
                StringBuilder startlocation = new StringBuilder(100);
                StringBuilder comment = new StringBuilder(160);
                StringBuilder material = new StringBuilder(20);
                int lift = 0;
                byte isMetric = 0;
                float layerThickness = 0, pavingWidth = 0, sampleRate = 0;
                short sensorsPerSampleRow = 0, sampleRowsPerBlock = 0;
                float rollingRadius = 0, sensorDistance = 0, measureHeight = 0, sampleOpenAngle = 0;
                int numberOfSensors = 0;
                int ignoredSensors = 0;


                errorCode = LogfileV4Bin.PDLO_GetHeader(ref headerType, ref headerNumber, ref day, ref month, ref year, ref hour, ref minute, ref second,
                    inspector, machine, client, roadwayid, startlocation,
                    comment, material, ref lift, ref isMetric, ref layerThickness, ref pavingWidth,
                    ref sampleRate, ref sensorsPerSampleRow, ref sampleRowsPerBlock, ref rollingRadius, ref sensorDistance, ref measureHeight,
                    ref sampleOpenAngle, ref numberOfSensors, ref ignoredSensors);
                logger.Debug("PDLO_GetHeader returned {0}", errorCode);
                if (errorCode != (uint)PDLOErrorsFileContents.NoError)
                {
                    LogfileV4Bin.PDLO_Exit();

                    logger.Error((int)errorCode + " PDLO_GetHeader failed. Throwing LogfileCurruptedException.");
                    throw new LogfileCurruptedException("PDLO_GetHeader() error code is " + errorCode.ToString())
                    {
                        Source = "LogfileV5Bin"
                    };
                }
                // CreationDate keeps only the date, while StartTime adds the time of day.
                // Out-of-range header fields make these constructors throw, and that ends up in
                // result via the catch.
                CreationDate = new DateTime(year, month, day);
                StartTime = new DateTime(year, month, day, hour, minute, second);
                OperatorName = inspector.ToString();
                RoadwayID = roadwayid.ToString();
                StartLocation = startlocation.ToString();
                Comment = comment.ToString();
                Lift = lift;
                // Only a flag value of exactly 1 means metric; any other byte is handled as
                // imperial below.
                this._IsMetric = isMetric == 1;
                LayerThickness = layerThickness;
                PavingWidth = pavingWidth;
                SampleRate = sampleRate;
                RollingRadius = rollingRadius;
                SensorDistance = sensorDistance;
                MeasureHeight = measureHeight;
                SampleSpot.OpenAngle = sampleOpenAngle;
                NumberOfSensors = numberOfSensors;

                // For metric files these three values are multiplied by 100, for example 0.25
                // becomes 25; imperial files skip this step.
                if (this._IsMetric)
                {
                    SampleRate *= 100;
                    RollingRadius *= 100;
                    LayerThickness *= 100;
                }


                // Total row count, used only for the progress percentage and log messages.
                int numberOfSampleRows = 0;
                LogfileV4Bin.PDLO_GetRowCount(ref numberOfSampleRows);

                // Read station information
                float startStation = 0, startStationOffset = 0, stationDistance = 0;
                bool stationsAscending = false;
                float distanceCorrectionFactor = 0;
                errorCode = LogfileV4Bin.PDLO_GetStationInfo(ref startStation, ref startStationOffset, ref stationDistance,
                                                   ref stationsAscending, ref distanceCorrectionFactor);
                if (errorCode != (uint)PDLOErrorsFileContents.NoError)
                {
                    LogfileV4Bin.PDLO_Exit();

                    logger.Error((int)errorCode + " PDLO_GetStationInfo failed. Throwing LogfileCurruptedException.");
                    throw new LogfileCurruptedException("PDLO_GetStationInfo() error code is " + errorCode.ToString())
                    {
                        Source = "LogfileV5Bin"
                    };
                }
                // Rounded to six decimals so that tiny deviations count as 1, for example
                // 1.0000004 becomes 1 and fires no event. A factor of zero or below is replaced by
                // 1, meaning no correction.
                DistanceCorrectionFactor = Math.Round(distanceCorrectionFactor, 6);
                if (DistanceCorrectionFactor <= 0)
                {
                    DistanceCorrectionFactor = 1;
                }
                // Station values are rounded to two decimals before any unit conversion below.
                StartStationOffset = Math.Round(startStationOffset, 2);
                StartStation = Math.Round(startStation, 2);
                StationDistance = Math.Round(stationDistance, 2);
                StationsAscending = stationsAscending;

                // Always convert to metric units
                if (!this._IsMetric)
                {
                    // Imperial header values are made metric: one group is multiplied by 2.54
                    // (inches to centimetres) and the other divided by 3.2808399 (feet per metre).
                    // For example, a paving width of 12 becomes 3.6576.
                    LayerThickness = LayerThickness * 2.54;
                    MeasureHeight = MeasureHeight / 3.2808399;
                    PavingWidth = PavingWidth / 3.2808399;
                    RollingRadius = RollingRadius * 2.54;
                    SampleRate = SampleRate * 2.54;
                    SensorDistance = SensorDistance / 3.2808399;
                    StartStationOffset = StartStationOffset / 3.2808399;
                    StationDistance = StationDistance / 3.2808399;
                }

                //Get Information of ignored sensors in LogfileHeader
                uint sensorMask = 0x0;
                errorCode = PDLO_GetSensorMask(ref sensorMask);
                // Bit 31 of the mask belongs to sensor 0, bit 30 to sensor 1 and so on, and a
                // cleared bit marks the sensor as ignored. With mask 0xC0000000 and three sensors,
                // only sensor 2 is listed. From the 33rd sensor on the probe bit is 0, so no
                // further sensor is added.
                _SensorsOffMat = new List<ISensorOffMat>();
                uint counter = 0x80000000;
                for (int i = 0; i < numberOfSensors; i++)
                {
                    if ((sensorMask & counter) != counter)
                    {
                        _SensorsOffMat.Add(new SensorOffMat(i));
                    }
                    counter /= 2;
                }


                // Dumps the converted header values, so the logged figures are already in metric
                // units.
                logger.Debug("                FileName = {0}", FileName);
                logger.Debug("                 Version = {0}", Version);
                logger.Debug("            CreationDate = {0}", CreationDate);
                logger.Debug("               StartTime = {0}", StartTime);
                logger.Debug("            OperatorName = {0}", OperatorName);
                logger.Debug("               RoadwayID = {0}", RoadwayID);
                logger.Debug("           StartLocation = {0}", StartLocation);
                logger.Debug("                 Comment = {0}", Comment);
                logger.Debug("                    Lift = {0}", Lift);
                logger.Debug("          LayerThickness = {0}", LayerThickness);
                logger.Debug("             PavingWidth = {0}", PavingWidth);
                logger.Debug("              SampleRate = {0}", SampleRate);
                logger.Debug("           RollingRadius = {0}", RollingRadius);
                logger.Debug("          SensorDistance = {0}", SensorDistance);
                logger.Debug("           MeasureHeight = {0}", MeasureHeight);
                logger.Debug("         NumberOfSensors = {0}", NumberOfSensors);
                logger.Debug("            StartStation = {0}", StartStation);
                logger.Debug("      StartStationOffset = {0}", StartStationOffset);
                logger.Debug("         StationDistance = {0}", StationDistance);
                logger.Debug("       StationsAscending = {0}", StationsAscending);
                logger.Debug("DistanceCorrectionFactor = {0}", DistanceCorrectionFactor);

                foreach (ISensorOffMat sensor in _SensorsOffMat)
                {
                    logger.Debug("Sensor {0} ignored.", sensor.Index);
                }

                // Without a subscriber, or with a factor of exactly 1, _UseDistanceCorrection
                // keeps whatever value it already had.
                if (DistanceCorrectionFactor != 1 && CustomReadEventOccured != null)
                {
                    logger.Debug("  DistanceCorrectionFactor is {0}. Firing CustomReadEventOccured.",DistanceCorrectionFactor);
                    // Fire event if factor is not 1. Needs to be handled
                    TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs.DistanceCorrectionEventArgs
                        dcea = new TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs.DistanceCorrectionEventArgs((double)DistanceCorrectionFactor);
                    // The handler is called synchronously. Afterwards Read checks Handled every
                    // 100 ms, so a handler may decide later on another thread but must set Handled
                    // in the end.
                    CustomReadEventOccured(this, dcea);
                    while (!dcea.Handled) Thread.Sleep(100);
                    _UseDistanceCorrection = dcea.UseDistanceCorrection;
                }

                logger.Debug("Reading log file data");
                // Rows are collected locally and published to Data only after the whole file has
                // been read.
                List<ISampleRow> sampleRowList = new List<ISampleRow>();

                // create local buffers only of size of blocks to read
                float[] irValues = new float[NumberOfSensors * DataRowBlockSize];
                float[] latValues = new float[DataRowBlockSize];
                float[] longValues = new float[DataRowBlockSize];
                float[] distValues = new float[DataRowBlockSize];
                float[] speedValues = new float[DataRowBlockSize];
                int[] timestampValues = new int[DataRowBlockSize];

                // Offset is 1-based and moves forward by the row count each call delivers.
                int offset = 1; // index begins with 1 !!! nothing else !!!
                // Start values far outside the data range, so the first valid reading replaces
                // both.
                MinTemperature = 10000;
                MaxTemperature = -1000;

                SampleRow buffer = null;

                // Date part used for row UTC times, starting at the file's creation date and
                // advanced when the time of day wraps.
                m_LastThermalRowTimeStamp = new DateTime(CreationDate.Year, CreationDate.Month, CreationDate.Day);
                m_LastHourMinSec = 0;

                while (true)
                {
                    // Reset on every pass because it is passed by ref, and the value coming back
                    // is the number of rows used to advance offset.
                    int blockSize = DataRowBlockSize;
                    errorCode = LogfileV4Bin.PDLO_GetSensorDataBlock(offset, ref blockSize,
                        irValues, latValues, longValues, distValues, speedValues, timestampValues);

                    if (errorCode == NoMoreDataRows)
                        break;

                    // Any other status aborts the load. The catch stores the error in result, and
                    // Data stays unassigned for this read.
                    if (errorCode != (uint)PDLOErrorsFileContents.NoError)
                    {
                        logger.Debug("{0} of {1} data rows parsed.", sampleRowList.Count, numberOfSampleRows);
                        throw new LogfileCurruptedException("Error " + errorCode.ToString() + " occured during loading binary log file.");
                    }

                    // if metric dont convert
                    if (!this._IsMetric)
                    {
                        // convert 
                        // spot to °C
                        // distance to m
                        // speed to m
                        
                        distValues[0] *= 0.3048f;
                        // Only entry 0 of the distance and speed buffers feeds the row, so only
                        // that entry is converted from feet to metres (100 becomes 30.48).
                        speedValues[0] *= 0.3048f;

                        for (int j = 0; j < irValues.Length; j++)
                        {
                            // Fahrenheit to Celsius, for example 212 becomes 100. Readings at -100
                            // or below after conversion are left out of the min/max.
                            irValues[j] = (irValues[j] - 32) / 1.8f;

                            // Calc Max / min temperature without the overflow cases 
                            if (irValues[j] > -100)
                            {
                                MinTemperature = Math.Min(MinTemperature, irValues[j]);
                                MaxTemperature = Math.Max(MaxTemperature, irValues[j]);
                            }
                        }
                    }
                    else
                    {
                        // Metric readings are not converted; only the min/max is updated, again
                        // skipping values at -100 or below.
                        for (int j = 0; j < irValues.Length; j++)
                        {
                            // Calc Max / min temperature without the overflow cases 
                            if (irValues[j] > -100)
                            {
                                MinTemperature = Math.Min(MinTemperature, irValues[j]);
                                MaxTemperature = Math.Max(MaxTemperature, irValues[j]);
                            }
                        }
                    }

                    // continue with the next day when the time of day runs backwards
                    
                    if ((timestampValues[0] - m_LastHourMinSec) < 0)
                        m_LastThermalRowTimeStamp = m_LastThermalRowTimeStamp.AddDays(1);

                    // Time values are compared as encoded integers, so 235958 followed by 000003
                    // gives a negative difference and moves the date one day ahead.
                    m_LastHourMinSec = timestampValues[0];
                    
                    // One SampleRow is built per block call and numbered with its 1-based offset.
                    // Its spots take the whole irValues buffer, and its per-row values take
                    // element 0.
                    buffer = new SampleRow(offset);
                    buffer.CreateSampleSpots(irValues);
                    // Distance is scaled only when a subscriber accepted the correction, for
                    // example 100 × 1.02 gives 102.
                    if (_UseDistanceCorrection)
                    {
                        buffer.SetDistance((double)distValues[0] * DistanceCorrectionFactor);
                    }
                    else
                    {
                        buffer.SetDistance(distValues[0]);
                    }
                    buffer.SetGPS(longValues[0], latValues[0]);
                    buffer.SetSpeed(speedValues[0]); // in meter per s
                    buffer.SetTimeStamp(timestampValues[0]);

                    // Joins the tracked date with the row's time of day. The value is marked Utc
                    // without any time zone conversion.
                    DateTime dt = new DateTime(
                        m_LastThermalRowTimeStamp.Year,
                        m_LastThermalRowTimeStamp.Month,
                        m_LastThermalRowTimeStamp.Day,
                        buffer.TimeStamp.Hours,
                        buffer.TimeStamp.Minutes,
                        buffer.TimeStamp.Seconds,
                        buffer.TimeStamp.Milliseconds,
                        DateTimeKind.Utc
                        );

                    buffer.SetUtcDateTime(dt);

                    // add to list
                    sampleRowList.Add(buffer);
                    // Progress counts the last row of this block, for example offset 1, blockSize
                    // 50 and 200 rows give 25 percent.
                    result.SetProgressPercentage((int)(((double)offset + blockSize - 1) / numberOfSampleRows * 100));
                    offset += blockSize;
                }

                // After this, m_LastThermalRowTimeStamp is set to the last row's full time. With
                // no rows it stays at midnight of the creation date.
                Data = sampleRowList;
                // the last row holds the last time stamp of the file

                if(buffer != null)
                    m_LastThermalRowTimeStamp = new DateTime(
                        m_LastThermalRowTimeStamp.Year,
                        m_LastThermalRowTimeStamp.Month,
                        m_LastThermalRowTimeStamp.Day,
                        buffer.TimeStamp.Hours,
                        buffer.TimeStamp.Minutes,
                        buffer.TimeStamp.Seconds,
                        buffer.TimeStamp.Milliseconds,
                        DateTimeKind.Utc
                        );

                logger.Debug("{0} of {1} data rows parsed.", Data.Count, numberOfSampleRows);
                result.SetProgressPercentage(100);
                result.SetIsFinished(true);

            } // try
            catch (Exception e)
            {
                // Any failure, including the corrupt-file checks above, is stored on result;
                // IsFinished is not set on this path.
                logger.Error(e, "Could not read logfile");
                result.SetError(e);
            }
            finally
            {
                // The native library is closed on every path, success or failure.
                LogfileV4Bin.PDLO_Exit();
            } // finally

            // The callback runs after PDLO_Exit, on success and on error alike.
            if (_LoadingFinishedCallback != null)
                _LoadingFinishedCallback(result);

            logger.Trace("END Load LogfileV5Bin");
        }

        /// <summary>
        /// Export header to excel
        /// </summary>
        /// <param name="sw"></param>
        public override void ExportHeaderToExcel(StreamWriter sw, IUnits units)
        {
            // The base class writes the inherited header lines first; this override adds one line
            // for ignored sensors.
            base.ExportHeaderToExcel(sw, units);

            string ignoredSensors = string.Empty;
            // Ignored sensors are written as 1-based numbers separated by commas, so indices 2 and
            // 5 give "3, 6". A null or empty list gives an empty value.
            if (SensorsOffMat != null && SensorsOffMat.Count > 0)
            {
                ignoredSensors = (SensorsOffMat[0].Index + 1).ToString();
                for (int i = 1; i < SensorsOffMat.Count; i++)
                {
                    ignoredSensors += string.Format(", {0}", (SensorsOffMat[i].Index + 1).ToString());
                }
            }

            // Localized label, separator, then the sensor list.
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV5_IgnoredSensors") + s_ValueSeperator + ignoredSensors);
        }

        #endregion
    }
}
