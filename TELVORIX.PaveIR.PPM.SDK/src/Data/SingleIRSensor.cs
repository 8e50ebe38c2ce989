using System;
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Represents a single IR sensor which has measured data.
    /// </summary>
    public class SingleIRSensor
    {
        /// <summary>
        /// the sensor id
        /// </summary>
        private byte sensorId;

        /// <summary>
        /// the name / description
        /// </summary>
        private string name;

        /// <summary>
        /// the measurement positions
        /// </summary>
        private List<SingleIRSensorSpot> spots = new List<SingleIRSensorSpot>();

        /// <summary>
        /// the status of the sensor
        /// </summary>
        private SingleIRSensor.SensorStatus status;

        /// <summary>
        /// Gets the id of the single IR sensor
        /// </summary>
        public byte SensorId
        {
            get { return sensorId; }
        }

        /// <summary>
        /// Gets the name / description of the sensor
        /// </summary>
        public string Name
        {
            get { return name; }
        }

        /// <summary>
        /// Gets all the measured spots.
        /// </summary>
        public IList<SingleIRSensorSpot> Spots
        {
            // The live list is returned, so callers can add or remove spots directly.
            get { return spots; }
        }

        /// <summary>
        /// gets the status of the sensor.
        /// </summary>
        public SingleIRSensor.SensorStatus Status
        {
            get { return status; }
        }

        /// <summary>
        /// Constructs a new instance of the sensor data.
        /// </summary>
        /// <param name="sensorId">id / index of the sensor</param>
        /// <param name="sensorName">name or description of the sensor</param>
        /// <param name="status">status of the sensor</param>
        /// <param name="spots">the measured spots of the sensor</param>
        public SingleIRSensor(byte sensorId, string sensorName, SingleIRSensor.SensorStatus status, IEnumerable<SingleIRSensorSpot> spots = null)
        {
            this.sensorId = sensorId;
            this.name = sensorName;
            this.status = status;
            // The spots are copied into this sensor's own list; a null argument leaves the list
            // empty.
            if (spots != null)
                this.spots.AddRange(spots);
        }
        /// <summary>
        /// Represents a temperature measurement spot with its relevant information.
        /// </summary>
        public class SingleIRSensorSpot
        {
            /// <summary>
            /// the timestamp when the value has been measured.
            /// </summary>
            private DateTime timeStamp;

            /// <summary>
            /// The distance where the measurement took place.
            /// </summary>
            private double distance;

            /// <summary>
            /// The temperature which has been measured by the sensor.
            /// </summary>
            private double temperature;

            /// <summary>
            /// Gets the timestamp of the measurement.
            /// </summary>
            public DateTime TimeStamp
            {
                get { return timeStamp; }
            }

            /// <summary>
            /// Gets the distance of the measurement.
            /// </summary>
            public double Distance
            {
                get { return distance; }
            }

            /// <summary>
            /// Gets the measured temperature.
            /// </summary>
            public double Temperature
            {
                get { return temperature; }
            }

            /// <summary>
            /// Constructs a new instance of a spot measurement.
            /// </summary>
            /// <param name="time">time of measurement</param>
            /// <param name="distance">distance at the measurement</param>
            /// <param name="temperature">temperature of measurement in degree celsius.</param>
            public SingleIRSensorSpot(DateTime time, double distance, double temperature)
            {
                this.timeStamp = time;
                this.distance = distance;
                this.temperature = temperature;
            }

            /// <summary>
            /// Constructs a new instance of a spot measurement.
            /// </summary>
            /// <param name="time">time of measurement</param>
            /// <param name="distance">distance at the measurement in cm</param>
            /// <param name="temperature">temperature of measurement in 0.1 °C</param>
            public SingleIRSensorSpot(DateTime time, int distance, short temperature)
            {
                this.timeStamp = time;
                // This overload takes raw integer units: 1234 cm becomes 12.34 and 215 tenths of a
                // degree becomes 21.5 °C. Because of overload resolution, an int and a short pick
                // this overload, while doubles pick the one above.
                this.distance = (distance / 100d);
                this.temperature = (temperature / 10d);
            }
        }

        /// <summary>
        /// Indicates the status of the sensor recognized at the time of scan.
        /// </summary>
        public enum SensorStatus
        {
            /// <summary>
            /// sensor worked fine
            /// </summary>
            OK = 0,
            /// <summary>
            /// the sensor is missing
            /// </summary>
            MISSING = 1,
            /// <summary>
            /// an unrecoverable error has occured
            /// </summary>
            GENERAL_ERROR = 2
        }
    }
}
