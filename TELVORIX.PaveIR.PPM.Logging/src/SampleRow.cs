/*
 * Holds one row of samples: SampleSpot readings plus distance, speed, GPS coordinates, time of day
 * and a UTC time. These are filled through setters after construction, for example once per data
 * block by LogfileV5Bin.Read. Rows compare by distance, and disposing a row detaches its spots and
 * drops the array.
 */
using System;
using System.Diagnostics;
using TELVORIX.PaveIR.PPM.SDK;
using SerTypes;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Represents sample row part in the data
    /// </summary>
    [DebuggerDisplay("Dist = {_Distance}, Time = {_TimeStamp}, Speed = {_Speed}")]
    public class SampleRow : ISampleRow, IDisposable, IComparable
    {
        /// <summary>
        /// Shared by all rows; it only sizes the initial _Spots array of rows created afterwards.
        /// </summary>
        private static int _NumberOfSensors;
        private TimeSpan _TimeStamp;
        private double _Distance;
        private double _Speed;
        private double _GPSLongitude;
        private double _GPSLatitude;
        private int _Index;
        /// <summary>
        /// Sized from the static sensor count when the row is created, and replaced whenever
        /// CreateSampleSpots runs.
        /// </summary>
        private ISampleSpot[] _Spots = new ISampleSpot[_NumberOfSensors];
        private GPSPosition _GPSPosition;
        private DateTime m_UtcDateTime;

        public SampleRow(int index)
        {
            _Index = index;
        }

        public GPSPosition GPSPosition
        {
            get { return _GPSPosition; }
            set { _GPSPosition = value; }
        }

        /// <summary>
        /// Create SampleSpot object at once. Should save time after measuring with more than 20 sensors
        /// </summary>
        /// <param name="irValues"></param>
        public void CreateSampleSpots(float[] irValues)
        {
            // Array length follows the input rather than NumberOfSensors. Each spot keeps a back
            // reference to this row and its zero-based position.
            _Spots = new ISampleSpot[irValues.Length];
            for (int i = 0; i < _Spots.Length; i++)
            {
                _Spots[i] = new SampleSpot(this, irValues[i], i);
            }
        }

        /// <summary>
        /// Create SampleSpot object at once by short values. Should save time after measuring with more than 20 sensors
        /// </summary>
        /// <param name="irValues"></param>
        public void CreateSampleSpots(short[] irValues)
        {
            _Spots = new ISampleSpot[irValues.Length];
            for (int i = 0; i < _Spots.Length; i++)
            {
                // Short inputs are tenths of a degree, so 235 becomes 23.5.
                _Spots[i] = new SampleSpot(this, irValues[i] / 10F, i);
            }
        }

        public void SetTimeStamp(int hourMinSec)
        {
            // The integer holds hhmmss. For 123456, the last two digits (56) become seconds and
            // 1234 splits into hours 12 and minutes 34, giving 12:34:56.
            int nMilliSeconds = hourMinSec % 100;
            hourMinSec /= 100;
            _TimeStamp = new TimeSpan(hourMinSec / 100, hourMinSec % 100, nMilliSeconds);

        }

        public void SetTimeStamp(DateTime timeStamp)
        {
            // The day of the month becomes the days component of the span, so a 3rd-of-month
            // timestamp gives more than two days.
            _TimeStamp = new TimeSpan(timeStamp.Day, timeStamp.Hour, timeStamp.Minute, timeStamp.Second, timeStamp.Millisecond);
        }

        public void SetUtcDateTime(System.DateTime utcDateTime)
        {
            m_UtcDateTime = utcDateTime;
        }

        public void SetDistance(double distance)
        {
            _Distance = distance;
        }

        public void SetSpeed(double speed)
        {
            _Speed = speed;
            
        }

        public void SetGPS(double longitude, double latitude)
        {
            _GPSLongitude = longitude;
            _GPSLatitude = latitude;
        }

        private void DisposeSampleSpots()
        {
            // Entries that are null or not SampleSpot fail the type test and are skipped.
            for (int i = 0; i < _Spots.Length; i++)
            {
                if (_Spots[i] is SampleSpot)
                {
                    ((SampleSpot)_Spots[i]).Dispose();
                }
            }
        }

        #region ISampleRow Members

         public double GPSLatitude
        {
            get { return _GPSLatitude; }
        }

         public double GPSLongitude
        {
            get { return _GPSLongitude; }
        }

         public double Speed
        {
            get { return _Speed; }
        }

         public double Distance
        {
            get { return _Distance; }
            set { _Distance = value; }        }

         public TimeSpan TimeStamp
        {
            get { return _TimeStamp; }
        }

         public ISampleSpot[] Spots
        {
            get { return _Spots; }
        }

        public static int NumberOfSensors
        {
            get { return _NumberOfSensors; }
            set { _NumberOfSensors = value; }
        }

        public int Index { get { return _Index; } }

        public System.DateTime UtcDateTime { get { return m_UtcDateTime; } }

        #endregion

        #region IDisposable Members

         /// <summary>
         /// Spot back references are cleared first; afterwards Spots returns null.
         /// </summary>
         public void Dispose()
         {
             DisposeSampleSpots();
             _Spots = null;
         }

        #endregion

        #region IComparable Members

        /// <summary>
        /// Rows are ordered by distance.
        /// </summary>
        public int CompareTo(object obj)
        {
             // A null argument also fails the type test and throws.
             if (!(obj is SampleRow))
                 throw new ArgumentException("Object of type SampleRow expected");

             SampleRow row = obj as SampleRow;
             return this.Distance.CompareTo(row.Distance);
        }

        #endregion
    }
}
