/*
 * Holds the outcome of a thermal analysis over one stretch of a project, bounded by a beginning
 * and an ending ProfileRow, together with the segregated spot groups found in it.
 * NewSDKThermalProfileResult starts with empty lists, false flags and zero temperatures, and a
 * caller fills it through the setters and by adding to its lists. NewSDKSegregatedLocation
 * collects the ThermalSpots of one hot or cold group and derives its extreme-temperature spots and
 * its boundary spots from that list. Its four boundary properties stay null until
 * CalculateBoundary runs, so spots must be added before calling it.
 */
using System;
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public class NewSDKThermalProfileResult
    {
        #region Fields

        private ProfileRow _ProfileBeginning;
        private ProfileRow _ProfileEnding;

        private double _TemperatureMax;
        private double _TemperatureMin;

        private bool _CoveredByPaverStops;
        private bool _NoSensorsAnalysed;
        private List<ThermalSpot> _AnalysedSpots;
        private List<NewSDKSegregatedLocation> _SegregatedLocations;

        /// <summary>
        /// Used only by the two station properties, so a null provider makes those properties throw
        /// a NullReferenceException.
        /// </summary>
        private IProjectDataProvider project;
        #endregion

        #region Properties

        public List<NewSDKSegregatedLocation> SegregatedLocations
        {
            get { return _SegregatedLocations; }
        }

        public List<ThermalSpot> AnalysedSpots
        {
            get { return _AnalysedSpots; }
        }

        public bool NoSensorsAnalysed
        {
            get { return _NoSensorsAnalysed; }
        }

        public bool CoveredByPaverStops
        {
            get { return _CoveredByPaverStops; }
        }

        public double TemperatureMin { get { return _TemperatureMin; } }
        public double TemperatureMax { get { return _TemperatureMax; } }

        /// <summary>
        /// Derived on each read, so it is 0 until SetTemperatures is called; for example, max 150
        /// and min 120 give 30.
        /// </summary>
        public double TemperatureDifferential
        {
            get { return _TemperatureMax - _TemperatureMin; }
        }

        public ProfileRow ProfileEnding { get { return _ProfileEnding; } }
        public ProfileRow ProfileBeginning { get { return _ProfileBeginning; } }

        /// <summary>
        /// The station is converted through the project meta information on every read rather than
        /// stored.
        /// </summary>
        public double ProfileStartStation { get { return project.MetaInformation.GetStationAtDistance(_ProfileBeginning.Distance); } }
        public double ProfileEndStation { get { return project.MetaInformation.GetStationAtDistance(_ProfileEnding.Distance); } }

        #endregion

        #region Constructor

        public NewSDKThermalProfileResult(ProfileRow beginning, ProfileRow ending, IProjectDataProvider logfile)
        {
            _ProfileBeginning = beginning;
            _ProfileEnding = ending;

            _AnalysedSpots = new List<ThermalSpot>();
            _SegregatedLocations = new List<NewSDKSegregatedLocation>();
            this.project = logfile;
        }

        #endregion

        #region Setter

        /// <summary>
        /// These flags can only be switched on; nothing in this class clears them again.
        /// </summary>
        public void SetCoveredByPaverStops()
        {
            _CoveredByPaverStops = true;
        }

        public void SetNoSensorsAnalysed()
        {
            _NoSensorsAnalysed = true;
        }

        /// <summary>
        /// Max comes first in the argument order, and the values are stored unchecked, so swapped
        /// arguments give a negative differential.
        /// </summary>
        public void SetTemperatures(double maxTemp, double minTemp)
        {
            this._TemperatureMax = maxTemp;
            this._TemperatureMin = minTemp;
        }

        #endregion

    }


    public class NewSDKSegregatedLocation
    {
        #region Fields

        public static readonly double MaxSampleSpotDistance = 0.3048;   // 1 Feet
        public static readonly double MaxWidth = 5.0;                   // 16 feet

        private List<ThermalSpot> _SpotList;
        private ThermalSpot _OuterLeft;
        private ThermalSpot _OuterRight;
        private ThermalSpot _NearProjectStart;
        private ThermalSpot _FarProjectStart;
        private bool _IsHotLocation;

        #endregion

        #region Properties

        public bool IsHotLocation
        {
            get { return _IsHotLocation;  }
        }

        public ThermalSpot NearProjectStart { get { return _NearProjectStart; } }
        public ThermalSpot FarProjectStart { get { return _FarProjectStart; } }
        public ThermalSpot OuterRight { get { return _OuterRight; } }
        public ThermalSpot OuterLeft { get { return _OuterLeft; } }

        public List<ThermalSpot> SpotList
        {
            get
            {
                return _SpotList;
            }
        }
        #endregion

        #region Public Methods
        public NewSDKSegregatedLocation(bool isHot)
        {
            _SpotList = new List<ThermalSpot>();
            _IsHotLocation = isHot;
        }

        /// <summary>
        /// A linear scan that starts from a -1000 floor; an empty list, or one whose temperatures
        /// are all at or below -1000, returns null. On a tie the first spot in the list wins,
        /// because the comparison is strict.
        /// </summary>
        public ThermalSpot GetMaxTemperatureSpot()
        {
            ThermalSpot maxSpot = null;
            float maxTemp = -1000;

            foreach (ThermalSpot s in _SpotList)
            {
                if (s.Temperature > maxTemp)
                {
                    maxSpot = s;
                    maxTemp = (float)s.Temperature;
                }
            }
            return maxSpot;
        }

        /// <summary>
        /// Mirrors GetMaxTemperatureSpot with a 1000 ceiling: null for an empty list or all
        /// temperatures at or above 1000, and the first spot wins on a tie.
        /// </summary>
        public ThermalSpot GetMinTemperatureSpot()
        {
            ThermalSpot minSpot = null;
            float minTemp = 1000;

            foreach (ThermalSpot s in _SpotList)
            {
                if (s.Temperature < minTemp)
                {
                    minSpot = s;
                    minTemp = (float)s.Temperature;
                }
            }
            return minSpot;
        }

        /// <summary>
        /// Makes one pass over the list and keeps the first spot reaching each extreme. Example:
        /// spots (distance 10, index 3), (12, 1), (11, 5) give Near = first, Far = second,
        /// OuterLeft = second, OuterRight = third. An empty list leaves all four null.
        /// </summary>
        public void CalculateBoundary()
        {
            this._NearProjectStart = null;
            this._FarProjectStart = null;
            this._OuterLeft = null;
            this._OuterRight = null;

            // initial values - to be replaced by any match of course
            double minDistance = Double.MaxValue;
            double maxDistance = Double.MinValue;
            double minIndex = Double.MaxValue;
            // Starting at -1 lets any spot with a sensor index of 0 or more become OuterRight; a
            // spot with a negative index never does.
            double maxIndex = -1.0;

            foreach (ThermalSpot spot in _SpotList)
            {
                // Reads each spot's parent row, which ProfileRow's constructor assigns through
                // SetParentRow.
                if (spot.ParentRow.Distance < minDistance)
                {
                    minDistance = spot.ParentRow.Distance;
                    _NearProjectStart = spot;
                }

                if (spot.ParentRow.Distance > maxDistance)
                {
                    maxDistance = spot.ParentRow.Distance;
                    _FarProjectStart = spot;
                }

                if (spot.SensorIndex < minIndex)
                {
                    minIndex = spot.SensorIndex;
                    _OuterLeft = spot;
                }

                if (spot.SensorIndex > maxIndex)
                {
                    maxIndex = spot.SensorIndex;
                    _OuterRight = spot;
                }
            }

        }
        #endregion
    }
}
