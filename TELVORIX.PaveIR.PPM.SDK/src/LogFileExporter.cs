/*
 * Exports measurement data to a delimited text file with a [HEADER] section of name/value lines,
 * followed by a [DATA] section holding one column-header line and then one line per time step.
 * Both ExportToCSV overloads fill a ProfileDataOrganizer.Builder with single-IR spots, weather
 * data and scan rows, call Create, and then loop on FindNextDate, reading the organizer's Current
 * values for each line. The column headers and each data line are built from the same organizer
 * queries in the same order. The columns line up only while those two blocks stay in step.
 */
using System;
using System.Collections.Generic;
using System.Device.Location;
using System.IO;
using System.Text;

namespace TELVORIX.PaveIR.PPM.SDK
{
    public class LogFileExporter
    {
        /// <summary>
        /// The header lines depend on which interfaces the log file implements. The checks are
        /// separate ifs rather than else-ifs, so a file implementing V4, V6 and V7 gets all three
        /// blocks in that order, and a file implementing none of them gets an empty [HEADER]
        /// section.
        /// </summary>
        public static void ExportToCSV(ILogfile logFile, string fileName, char separator = ';')
        {

            // Passing false for append truncates an existing file. The using block disposes the
            // writer, flushing what was already written, even when an exception ends the export
            // early.
            using (var sw = new StreamWriter(fileName, false))
            {
                // The builder only collects sources, so every Add call must come before Create
                // below; the organizer is created once and is not fed afterwards.
                ProfileDataOrganizer.Builder odb = new ProfileDataOrganizer.Builder();
                sw.WriteLine("[HEADER]");
                if (logFile is ILogfileV4)
                {
                    ILogfileV4 v4file = logFile as ILogfileV4;
                    // The format puts the name first, then the separator, then the value, so with
                    // the default separator this writes e.g. "Comment;first lift". Each value is
                    // written through its default string conversion.
                    sw.WriteLine("{1}{0}{2}", separator, "Comment", v4file.Comment);
                    sw.WriteLine("{1}{0}{2}", separator, "CreationDate", v4file.CreationDate);
                    sw.WriteLine("{1}{0}{2}", separator, "LayerThickness", v4file.LayerThickness);
                    sw.WriteLine("{1}{0}{2}", separator, "Lift", v4file.Lift);
                    sw.WriteLine("{1}{0}{2}", separator, "MeasureHeight", v4file.MeasureHeight);
                    sw.WriteLine("{1}{0}{2}", separator, "NumberOfSensors", v4file.NumberOfSensors);
                    sw.WriteLine("{1}{0}{2}", separator, "OperatorName", v4file.OperatorName);
                    sw.WriteLine("{1}{0}{2}", separator, "PavingWidth", v4file.PavingWidth);
                    sw.WriteLine("{1}{0}{2}", separator, "RoadwayID", v4file.RoadwayID);
                    sw.WriteLine("{1}{0}{2}", separator, "RollingRadius", v4file.RollingRadius);
                    sw.WriteLine("{1}{0}{2}", separator, "SampleRate", v4file.SampleRate);
                    sw.WriteLine("{1}{0}{2}", separator, "SegmentLength", v4file.SegmentLength);
                    sw.WriteLine("{1}{0}{2}", separator, "SensorDistance", v4file.SensorDistance);
                    sw.WriteLine("{1}{0}{2}", separator, "StartLocation", v4file.StartLocation);
                    sw.WriteLine("{1}{0}{2}", separator, "StartStation", v4file.StartStation);
                    sw.WriteLine("{1}{0}{2}", separator, "StartStationOffset", v4file.StartStationOffset);
                    sw.WriteLine("{1}{0}{2}", separator, "StartTime", v4file.StartTime);
                    sw.WriteLine("{1}{0}{2}", separator, "StationsAscending", v4file.StationsAscending);
                    sw.WriteLine("{1}{0}{2}", separator, "StationDistance", v4file.StationDistance);
                    sw.WriteLine("{1}{0}{2}", separator, "Version", v4file.Version);
                }
                // Only this block gives the builder single-IR spots and weather snapshots, so a
                // log file that is not ILogfileV6 supplies no data for the Sensor and weather
                // columns.
                if (logFile is ILogfileV6)
                {
                    ILogfileV6 v6file = logFile as ILogfileV6;
                    sw.WriteLine("{1}{0}{2}", separator, "DeviceID", v6file.DeviceID);
                    sw.WriteLine("{1}{0}{2}", separator, "ProjectLatitude", v6file.GPSCoordinates.GPSLatitude);
                    sw.WriteLine("{1}{0}{2}", separator, "ProjectLongitude", v6file.GPSCoordinates.GPSLongitude);
                    sw.WriteLine("{1}{0}{2}", separator, "PaverID", v6file.PaverID);
                    odb.AddSingleIRSpots(v6file.SingleIRSpots);
                    odb.AddWeatherData(v6file.WeatherSnapshots);
                }
                if (logFile is ILogfileV7)
                {
                    ILogfileV7 v7file = logFile as ILogfileV7;
                    sw.WriteLine("{1}{0}{2}", separator, "CrewID", v7file.CrewID);
                    sw.WriteLine("{1}{0}{2}", separator, "GeneratedBy", v7file.GeneratedBy);
                    sw.WriteLine("{1}{0}{2}", separator, "JobID", v7file.JobID);
                    sw.WriteLine("{1}{0}{2}", separator, "TimeZoneID", v7file.TimeZoneID);
                    sw.WriteLine("{1}{0}{2}", separator, "TimeZoneBias", v7file.TimeZoneBias);
                }

                // Scan rows come only from ILogfileData; without it the builder receives no sample
                // rows.
                if (logFile is ILogfileData)
                {
                    odb.AddSampleRows((logFile as ILogfileData).Data);
                }

                // The column header line follows the same order as each data line below: time,
                // distance, three GPS fields, one column per sensor id, the optional weather
                // block, then the scanner spots.
                sw.WriteLine("[DATA]");
                StringBuilder headerLine = new StringBuilder();
                headerLine.Append("Time").Append(separator)
                          .Append("Distance").Append(separator)
                          .Append("Latitude").Append(separator)
                          .Append("Longitude").Append(separator)
                          .Append("Altitude").Append(separator);
                ProfileDataOrganizer profileData = odb.Create();
                // The header and every row both call GetOrderedSensorIds, so sensor values stay
                // under their headers as long as it returns the same ids in the same order on each
                // call.
                foreach (byte sensorId in profileData.GetOrderedSensorIds())
                {
                    headerLine.Append("Sensor[" + sensorId + "]").Append(separator);
                }
                // The same HasWeatherData test guards the four weather values in each row, which
                // keeps four header columns and four values together.
                if (profileData.HasWeatherData)
                {
                    headerLine.Append("Humidity").Append(separator)
                              .Append("Pressure").Append(separator)
                              .Append("AirTemperature").Append(separator)
                              .Append("WindSpeed").Append(separator);
                }
                // Scanner columns are numbered from 1, and their count comes from
                // NumberOfSpotsInRow. Each data row, however, writes as many values as its current
                // row has spots.
                for (int i = 0; i < profileData.NumberOfSpotsInRow; i++)
                {
                    headerLine.Append("Scanner[" + (i + 1) + "]").Append(separator);
                }
                // Every field, including the last, is followed by the separator, so the header and
                // data lines all end with a trailing separator.
                sw.WriteLine(headerLine.ToString());
                // Each true result from FindNextDate produces one data line, and the loop ends on
                // the first false. The Current properties read below refer to the step just found.
                while (profileData.FindNextDate())
                {
                    StringBuilder line = new StringBuilder();
                    line.Append(profileData.CurrentDate.ToString()).Append(separator)
                        .Append(profileData.CurrentDistance).Append(separator)
                        .Append(profileData.CurrentGPSLatitude).Append(separator)
                        .Append(profileData.CurrentGPSLongitue).Append(separator)
                        .Append(profileData.CurrentGPSHeight).Append(separator);
                    foreach (byte sensorId in profileData.GetOrderedSensorIds())
                    {
                        // Sensor values are divided by 10 before writing, so a stored 1234 becomes
                        // 123.4. This is the same tenths scaling that SingleIRSensorSpot applies
                        // to its short temperature.
                        line.Append((profileData.GetCurrentIRSpotValue(sensorId) / 10d)).Append(separator);
                    }
                    if (profileData.HasWeatherData)
                    {
                        // Humidity and wind speed are divided by 100 and air temperature by 10, so
                        // stored values of 4550, 215 and 350 are written as 45.5, 2.15 and 35.
                        // Pressure is written unchanged.
                        line.Append(profileData.CurrentHumidity / 100d).Append(separator)
                            .Append(profileData.CurrentPressure).Append(separator)
                            .Append(profileData.CurrentAirTemperature / 10d).Append(separator)
                            .Append(profileData.CurrentWindSpeed / 100d).Append(separator);
                    }
                    //sample spots1
                    foreach (ISampleSpot iSampleSpot in profileData.CurrentThermalRow.Spots)
                    {
                        // Scanner values are written exactly as IRValue returns them, without the
                        // division by 10 applied to the sensor columns.
                        line.Append(iSampleSpot.IRValue).Append(separator);
                    }
                    sw.WriteLine(line);
                }

            }
        }


        /// <summary>
        /// Writes the same layout from a project data provider. The header comes from the project
        /// settings and meta information, and every line up to PaverID is written unconditionally.
        /// The MeasureHeight line carries the settings' BeamLength.
        /// </summary>
        public static void ExportToCSV(Data.IProjectDataProvider dataProvider, string fileName, char separator = ';')
        {

            using (var sw = new StreamWriter(fileName, false))
            {
                ProfileDataOrganizer.Builder odb = new ProfileDataOrganizer.Builder();
                sw.WriteLine("[HEADER]");
                Data.ProjectMetaInformation pmi = dataProvider.MetaInformation;
                SerTypes.ProjectSettings ps = dataProvider.ProjectFile.ProjectSettings;
                sw.WriteLine("{1}{0}{2}", separator, "Comment", ps.Comment);
                sw.WriteLine("{1}{0}{2}", separator, "CreationDate", ps.CreationDate);
                sw.WriteLine("{1}{0}{2}", separator, "LayerThickness", ps.LayerThickness);
                sw.WriteLine("{1}{0}{2}", separator, "Lift", ps.Lift);
                sw.WriteLine("{1}{0}{2}", separator, "MeasureHeight", ps.BeamLength);
                sw.WriteLine("{1}{0}{2}", separator, "NumberOfSensors", ps.NumberOfSensors);
                sw.WriteLine("{1}{0}{2}", separator, "OperatorName", ps.OperatorName);
                sw.WriteLine("{1}{0}{2}", separator, "PavingWidth", ps.PavingWidth);
                sw.WriteLine("{1}{0}{2}", separator, "RoadwayID", ps.RoadwayID);
                sw.WriteLine("{1}{0}{2}", separator, "RollingRadius", ps.RollingRadius);
                sw.WriteLine("{1}{0}{2}", separator, "SampleRate", ps.SampleRate);
                sw.WriteLine("{1}{0}{2}", separator, "SegmentLength", ps.SegmentLength);
                sw.WriteLine("{1}{0}{2}", separator, "StartLocation", ps.StartLocation);
                sw.WriteLine("{1}{0}{2}", separator, "StartStation", ps.StartStation);
                sw.WriteLine("{1}{0}{2}", separator, "StartStationOffset", ps.StartStationOffset);
                sw.WriteLine("{1}{0}{2}", separator, "StartTime", ps.StartTime);
                sw.WriteLine("{1}{0}{2}", separator, "StationsAscending", ps.StationsAscending);
                sw.WriteLine("{1}{0}{2}", separator, "StationDistance", ps.StationDistance);
                sw.WriteLine("{1}{0}{2}", separator, "Version", ps.Version);
                sw.WriteLine("{1}{0}{2}", separator, "DeviceID", ps.DeviceID);
                // The project coordinates come from the meta information, not from the settings
                // object used for the other header lines.
                sw.WriteLine("{1}{0}{2}", separator, "ProjectLatitude", pmi.ProjectLocation.Latitude);
                sw.WriteLine("{1}{0}{2}", separator, "ProjectLongitude", pmi.ProjectLocation.Longitude);
                sw.WriteLine("{1}{0}{2}", separator, "PaverID", ps.PaverID);
                // SingleTemperatures holds several spot collections. They are merged into one
                // list, in the order its Values enumerate, before being given to the builder.
                List<SerTypes.SingleIRSpot> singleIRSpots = new List<SerTypes.SingleIRSpot>();
                foreach (var spotSet in dataProvider.ProjectFile.SingleTemperatures.Values)
                    singleIRSpots.AddRange(spotSet);
                odb.AddSingleIRSpots(singleIRSpots);
                odb.AddWeatherData(dataProvider.ProjectFile.WeatherData);


                // The V7 lines land at the end of the header, after PaverID, which matches their
                // position in the log file overload.
                if (ps is SerTypes.ProjectSettingsV7)
                {
                    SerTypes.ProjectSettingsV7 v7file = ps as SerTypes.ProjectSettingsV7;
                    sw.WriteLine("{1}{0}{2}", separator, "CrewID", v7file.CrewID);
                    sw.WriteLine("{1}{0}{2}", separator, "GeneratedBy", v7file.GeneratedBy);
                    sw.WriteLine("{1}{0}{2}", separator, "JobID", v7file.JobID);
                    sw.WriteLine("{1}{0}{2}", separator, "TimeZoneID", v7file.TimeZoneID);
                    sw.WriteLine("{1}{0}{2}", separator, "TimeZoneBias", v7file.TimeZoneBias);
                }

                // Unlike the log file overload, the rows here are profile rows, so the loop below
                // reads CurrentProfileRow and ThermalSpot temperatures rather than
                // CurrentThermalRow.
                odb.AddProfileRows(dataProvider.ProfileRows);

                sw.WriteLine("[DATA]");
                StringBuilder headerLine = new StringBuilder();
                headerLine.Append("Time").Append(separator)
                          .Append("Distance").Append(separator)
                          .Append("Latitude").Append(separator)
                          .Append("Longitude").Append(separator)
                          .Append("Altitude").Append(separator);
                ProfileDataOrganizer profileData = odb.Create();
                foreach (byte sensorId in profileData.GetOrderedSensorIds())
                {
                    headerLine.Append("Sensor[" + sensorId + "]").Append(separator);
                }
                if (profileData.HasWeatherData)
                {
                    headerLine.Append("Humidity").Append(separator)
                              .Append("Pressure").Append(separator)
                              .Append("AirTemperature").Append(separator)
                              .Append("WindSpeed").Append(separator);
                }
                for (int i = 0; i < profileData.NumberOfSpotsInRow; i++)
                {
                    headerLine.Append("Scanner[" + (i + 1) + "]").Append(separator);
                }
                sw.WriteLine(headerLine.ToString());
                // Holds the previous formatted line, so a line identical to the one just before it
                // is not written again.
                string prevLine = null;
                while (profileData.FindNextDate())
                {
                    StringBuilder line = new StringBuilder();
                    line.Append(profileData.CurrentDate.ToString()).Append(separator)
                        .Append(profileData.CurrentDistance).Append(separator)
                        .Append(profileData.CurrentGPSLatitude).Append(separator)
                        .Append(profileData.CurrentGPSLongitue).Append(separator)
                        .Append(profileData.CurrentGPSHeight).Append(separator);
                    foreach (byte sensorId in profileData.GetOrderedSensorIds())
                    {
                        line.Append((profileData.GetCurrentIRSpotValue(sensorId) / 10d)).Append(separator);
                    }
                    if (profileData.HasWeatherData)
                    {
                        line.Append(profileData.CurrentHumidity / 100d).Append(separator)
                            .Append(profileData.CurrentPressure).Append(separator)
                            .Append(profileData.CurrentAirTemperature / 10d).Append(separator)
                            .Append(profileData.CurrentWindSpeed / 100d).Append(separator);
                    }
                    //sample spots1
                    foreach (Data.ThermalSpot iSampleSpot in profileData.CurrentProfileRow.Spots)
                    {
                        // Temperature is written as stored, without the division by 10 used for
                        // the Sensor columns.
                        line.Append(iSampleSpot.Temperature).Append(separator);
                    }
                    // Only adjacent duplicates are dropped. Time and distance are part of the
                    // text, so a line is skipped only when every field, time included, matches the
                    // previous line; for example, lines A, A, B, A produce A, B, A.
                    if (prevLine != line.ToString())
                        sw.WriteLine(line);
                    // prevLine is updated on every iteration, so a run of identical lines of any
                    // length is reduced to its first line.
                    prevLine = line.ToString();
                }

            }
        }

        public static void ExportToTxt(TELVORIX.PaveIR.PPM.SDK.Data.IProjectDataProvider dataProvider, string fileName)
        {
            using (var sw = new StreamWriter(fileName, false))
            {

            }
        }

    }
}
