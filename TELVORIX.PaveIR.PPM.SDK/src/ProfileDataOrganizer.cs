/*
 * Merges four kinds of time-stamped input into one chronological walk: thermal sample rows or
 * profile rows, single IR spots grouped by sensor, and weather records. A caller builds an
 * instance through the nested Builder and then calls FindNextDate repeatedly. Each call picks the
 * earliest pending timestamp across all sources, advances only that source's cursor, and updates
 * the shared current date, distance and GPS position. The Current* members read each source at its
 * cursor. A source that has not been stepped yet reports its first entry, and a stepped source
 * keeps reporting its last entry until it advances again.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
    using SerTypes;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    class ProfileDataOrganizer
    {
        /// <summary>
        /// Per-sensor cursor into sensorTraces. Each cursor starts at -1, meaning no spot of that
        /// sensor has been stepped yet.
        /// </summary>
        private Dictionary<byte, int> currentSensorValueIndices = new Dictionary<byte, int>();
        /// <summary>
        /// One cursor shared by sampleRows and profileRows. FindNextDate advances it over
        /// profileRows whenever any profile rows exist, and over sampleRows otherwise.
        /// </summary>
        private int currentSampleRowIndex = -1;
        private int currentWeatherDataIndex = -1;
        /// <summary>
        /// DateTime.MinValue doubles as "not set" inside FindNextDate, and it is also what
        /// CurrentDate reports once the walk has ended.
        /// </summary>
        private DateTime currentDate = DateTime.MinValue;

        private Dictionary<byte, List<SingleIRSpot>> sensorTraces = new Dictionary<byte, List<SingleIRSpot>>();
        private List<SDK.Data.ProfileRow> profileRows = new List<Data.ProfileRow>();
        private List<ISampleRow> sampleRows = new List<ISampleRow>();
        private List<SerTypes.WeatherData> weatherData = new List<SerTypes.WeatherData>();

        /// <summary>
        /// These are seeded from the first row when rows are added, then updated by whichever row
        /// or weather entry FindNextDate advances; IR spot steps never change them.
        /// </summary>
        private double currentDistance;
        private double currentGpsLatitude;
        private double currentGpsLongitude;

        /// <summary>
        /// Erstellt eine neue Instanz der Klasse ProfileDataOrganizer
        /// </summary>
        private ProfileDataOrganizer()
        {
        }

        /// <summary>
        /// Spots are appended in input order, and FindNextDate only compares the entry after the
        /// cursor. Each sensor's spots therefore have to arrive sorted by time to be walked
        /// chronologically.
        /// </summary>
        private void AddSingleIRSpot(SingleIRSpot spot)
        {
            if (!this.sensorTraces.ContainsKey(spot.SensorID))
            {
                this.sensorTraces[spot.SensorID] = new List<SingleIRSpot>();
                // The cursor is created together with the trace, so every key in sensorTraces also
                // has a cursor that FindNextDate and GetCurrentIRSpotValue can index.
                this.currentSensorValueIndices[spot.SensorID] = -1;
            }
            this.sensorTraces[spot.SensorID].Add(spot);
        }

        /// <summary>
        /// Liefert alle Sensor-Ids im aufsteigender Reihenfolge
        /// </summary>
        /// <returns>sortierte Liste mit Sensor-Id'n</returns>
        public byte[] GetOrderedSensorIds()
        {
            // The keys are copied into a new array before sorting, so the dictionary itself is
            // untouched; for example, sensors first seen as 3, 1, 2 yield [1, 2, 3].
            var result = this.sensorTraces.Keys.ToArray();
            Array.Sort(result);
            return result;
        }

        public double GetCurrentIRSpotValue(byte sensorId)
        {
            // Returns 0 for a sensor that never delivered a spot instead of throwing.
            if (!this.sensorTraces.ContainsKey(sensorId))
            {
                return 0;
            }
            else if (this.sensorTraces[sensorId].Count == 0)
            {
                return 0;
            }
            else
            {
                    // Clamping -1 to 0 means that, before the sensor's first step, the first
                    // spot's value is returned even if its timestamp lies after CurrentDate.
                    return this.sensorTraces[sensorId][Math.Max(0, this.currentSensorValueIndices[sensorId])].IRValue;
            }
        }

        public DateTime CurrentDate
        {
            get
            {
                return this.currentDate;
            }
        }

        public double CurrentDistance
        {
            get
            {
                return currentDistance;
            }
        }

        public double CurrentGPSLatitude
        {
            get
            {
                return currentGpsLatitude;
            }
        }

        public double CurrentGPSLongitue
        {
            get
            {
                return currentGpsLongitude;
            }
        }

        /// <summary>
        /// The weather getters clamp -1 to 0 but do not check for an empty list; check
        /// HasWeatherData first. The height alone gives 0 without weather data, because the CSV
        /// export writes it on every line.
        /// </summary>
        public double CurrentGPSHeight
        {
            get
            {
                if (!HasWeatherData) return 0;
                return this.weatherData[Math.Max(0, this.currentWeatherDataIndex)].GPSPosition.GPSAltitude;
            }
        }

        public double CurrentHumidity
        {
            get
            {
                return this.weatherData[Math.Max(0, this.currentWeatherDataIndex)].AirHumidity;
            }
        }

        public double CurrentPressure
        {
            get
            {
                return this.weatherData[Math.Max(0, this.currentWeatherDataIndex)].AirPressure;
            }
        }

        public double CurrentAirTemperature
        {
            get
            {
                return this.weatherData[Math.Max(0, this.currentWeatherDataIndex)].AirTemperature;
            }
        }

        public double CurrentWindSpeed
        {
            get
            {
                return this.weatherData[Math.Max(0, this.currentWeatherDataIndex)].WindSpeed;
            }
        }

        public int NumberOfSpotsInRow
        {
            get
            {
                // Sample rows take precedence here, whereas FindNextDate prefers profile rows.
                // Only the first row is inspected, so all rows are taken to have the same spot
                // count.
                if (this.sampleRows.Count > 0)
                {
                    return this.sampleRows[0].Spots.Length;
                }
                else if (this.profileRows.Count > 0)
                {
                    return this.profileRows[0].Spots.Length;
                }
                return 0;
            }
        }

        public ISampleRow CurrentThermalRow
        {
            get
            {
                if (this.sampleRows.Count == 0)
                {
                    return null;
                }

                // The shared cursor is clamped, so the first row is returned before any row step
                // has happened.
                return this.sampleRows[Math.Max(0, this.currentSampleRowIndex)];
            }
        }

        public TELVORIX.PaveIR.PPM.SDK.Data.ProfileRow CurrentProfileRow
        {
            get
            {
                if (this.profileRows.Count == 0)
                {
                    return null;
                }

                return this.profileRows[Math.Max(0, this.currentSampleRowIndex)];
            }
        }

        public bool HasWeatherData
        {
            get
            {
                return this.weatherData.Count > 0;
            }
        }

        /// <summary>
        /// Sucht die nächsten Zeitstempel
        /// </summary>
        /// <returns>true, wenn ein weiterer Zeitstempel gefunden wurde. false wenn alle Daten verarbeitet wurden</returns>
        public bool FindNextDate()
        {
            // The row candidate is chosen first. Each sensor, and then the weather record,
            // replaces it only if strictly earlier. On equal timestamps the row therefore wins
            // over spots and weather, and the first sensor in dictionary order wins over later
            // ones.
            var nextDate = DateTime.MinValue;
            var nextDateSource = DataSource.NONE;
            byte sensorId = 0;

            if (this.profileRows.Count == 0)
            {
                // Example: with 4 sample rows and the cursor at 2, row 3 becomes the candidate; at
                // cursor 3 no row is left.
                if (this.currentSampleRowIndex < this.sampleRows.Count - 1)
                {
                    nextDateSource = DataSource.SampleRow;
                    nextDate = this.sampleRows[this.currentSampleRowIndex + 1].UtcDateTime;
                }
            }
            else if (this.currentSampleRowIndex < this.profileRows.Count - 1)
            {
                nextDateSource = DataSource.ProfileRow;
                nextDate = this.profileRows[this.currentSampleRowIndex + 1].TimeStamp;
            }

            foreach (var id in this.sensorTraces.Keys)
            {
                var curIndex = this.currentSensorValueIndices[id];

                // True only when a next spot exists: with 3 spots, cursor 1 qualifies because
                // index 2 exists, while cursor 2 does not.
                if (curIndex <= this.sensorTraces[id].Count - 2)
                {
                    //Date is smaller or nextDate was not set
                    if ((this.sensorTraces[id][curIndex + 1].TimeStamp < nextDate)
                        || (nextDate == DateTime.MinValue))
                    {
                        nextDateSource = DataSource.SingleIRSpots;
                        nextDate = this.sensorTraces[id][curIndex + 1].TimeStamp;
                        sensorId = id;
                    }
                }
            }

            // Weather is checked last, so it takes over only if its next timestamp is strictly
            // earlier than every row and spot candidate.
            if (this.currentWeatherDataIndex < this.weatherData.Count - 1)
            {
                if ((this.weatherData[this.currentWeatherDataIndex + 1].TimeStamp < nextDate) || (nextDate == DateTime.MinValue))
                {
                    nextDateSource = DataSource.WeatherData;
                    nextDate = this.weatherData[this.currentWeatherDataIndex + 1].TimeStamp;
                }
            }

            // This is set before the switch, so when nothing is left CurrentDate becomes
            // DateTime.MinValue.
            this.currentDate = nextDate;

            switch (nextDateSource)
            {
                // All sources are exhausted; no cursor moves, and the last distance and GPS values
                // stay in place.
                case DataSource.NONE:
                    return false;

                case DataSource.SampleRow:
                    this.currentSampleRowIndex++;
                    this.currentDistance = this.sampleRows[this.currentSampleRowIndex].Distance;
                    this.currentGpsLatitude = this.sampleRows[this.currentSampleRowIndex].GPSLatitude;
                    this.currentGpsLongitude = this.sampleRows[this.currentSampleRowIndex].GPSLongitude;
                    return true;

                case DataSource.ProfileRow:
                    // The shared cursor moves here as well, so CurrentThermalRow and
                    // CurrentProfileRow both read this new index.
                    this.currentSampleRowIndex++;
                    this.currentDistance = this.profileRows[this.currentSampleRowIndex].Distance;
                    this.currentGpsLatitude = this.profileRows[this.currentSampleRowIndex].Location.Latitude;
                    this.currentGpsLongitude = this.profileRows[this.currentSampleRowIndex].Location.Longitude;
                    return true;

                // Only that sensor's cursor moves. Distance and GPS keep the values from the last
                // row or weather step.
                case DataSource.SingleIRSpots:
                    this.currentSensorValueIndices[sensorId]++;
                    return true;

                case DataSource.WeatherData:
                    this.currentWeatherDataIndex++;
                    // The weather distance is divided by 100 before it is stored, so 250 becomes
                    // 2.5, while row distances are taken as they are.
                    this.currentDistance = this.weatherData[this.currentWeatherDataIndex].Distance / 100d;
                    return true;

                default:
                    return false;
            }
        }

        private void AddSampleRows(IList<ISampleRow> sampleRows)
        {
            // A null list is ignored, and the organizer keeps an empty row source.
            if (sampleRows == null)
            {
                return;
            }

            // AddRange copies the elements into the organizer's own list, so later changes to the
            // caller's list are not seen here.
            this.sampleRows.AddRange(sampleRows);

            if (sampleRows.Count > 0)
            {
                // Seeds the current distance and GPS from the first row so they hold a value
                // before the first FindNextDate call.
                this.currentDistance = sampleRows[0].Distance;
                this.currentGpsLatitude = sampleRows[0].GPSLatitude;
                this.currentGpsLongitude = sampleRows[0].GPSLongitude;
            }
        }

        private void AddProfileRows(IList<TELVORIX.PaveIR.PPM.SDK.Data.ProfileRow> profileRows)
        {
            if (profileRows == null)
            {
                return;
            }

            this.profileRows.AddRange(profileRows);

            if (profileRows.Count > 0)
            {
                this.currentDistance = profileRows[0].Distance;
                this.currentGpsLatitude = profileRows[0].Location.Latitude;
                this.currentGpsLongitude = profileRows[0].Location.Longitude;
            }
        }

        private void AddWeatherData(IList<SerTypes.WeatherData> weatherData)
        {
            if (weatherData == null)
            {
                return;
            }

            // Weather records leave distance and GPS unseeded; those change only when FindNextDate
            // steps onto a weather entry.
            this.weatherData.AddRange(weatherData);
        }

        /// <summary>
        /// Datenquelle von Messsdaten
        /// </summary>
        private enum DataSource
        {
            /// <summary>
            /// Keine Datenquelle
            /// </summary>
            NONE,

            /// <summary>
            /// Thermalzeile
            /// </summary>
            SampleRow,

            /// <summary>
            /// Profilezeile
            /// </summary>
            ProfileRow,

            /// <summary>
            /// Einzelspot
            /// </summary>
            SingleIRSpots,

            /// <summary>
            /// Wetterdaten
            /// </summary>
            WeatherData
        }

        /// <summary>
        /// Collects the input lists for Create. Each Add method only stores the reference, and a
        /// repeated call replaces the earlier list. Nothing is read until Create, and any list left
        /// null is skipped there.
        /// </summary>
        public class Builder
        {
            private IList<SDK.Data.ProfileRow> profileRows;
            private IList<ISampleRow> sampleRows;
            private IList<SerTypes.SingleIRSpot> singleIRSpots;
            private IList<SerTypes.WeatherData> weatherData;

            public Builder()
            {
            }

            public Builder AddProfileRows(IList<SDK.Data.ProfileRow> profileRows)
            {
                this.profileRows = profileRows;
                return this;
            }

            public Builder AddSampleRows(IList<ISampleRow> sampleRows)
            {
                this.sampleRows = sampleRows;
                return this;
            }

            public Builder AddSingleIRSpots(IList<SingleIRSpot> singleIRSpots)
            {
                this.singleIRSpots = singleIRSpots;
                return this;
            }

            public Builder AddWeatherData(IList<SerTypes.WeatherData> weatherData)
            {
                this.weatherData = weatherData;
                return this;
            }

            public ProfileDataOrganizer Create()
            {
                ProfileDataOrganizer po = new ProfileDataOrganizer();

                // Sample rows are added before profile rows. When both are given, the first
                // profile row overwrites the seeded distance and GPS, matching FindNextDate, which
                // then walks the profile rows.
                po.AddSampleRows(this.sampleRows);
                po.AddProfileRows(this.profileRows);

                // Each spot is routed to its sensor's trace in input order, which creates the
                // trace and its -1 cursor on that sensor's first spot.
                if (this.singleIRSpots != null)
                {
                    foreach (var singleIRSpot in singleIRSpots)
                    {
                        po.AddSingleIRSpot(singleIRSpot);
                    }
                }

                po.AddWeatherData(this.weatherData);

                return po;
            }
        }
    }
}
