/*
 * Downloads paving projects from a WCF web service and turns them into local LogfileV7 objects,
 * optionally writing them to a file. A caller sets UserName, Password and, if needed,
 * WebServiceUrl, lists a domain's projects for a time range with GetAvailableProjects, then passes
 * a returned ProjectSetting to DownloadProject. Both service calls go through getClient, which
 * lazily builds one cached proxy from the shared binding and the current URL and credentials.
 * Changing the URL or either credential clears that cache, so the next call builds a new proxy.
 * convert maps the fetched project field by field, filling defaults for absent optional values and
 * rescaling several of them.
 */
using System;
using System.Linq;
using TELVORIX.PaveIR.PPM.Logging;
using TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4;
using System.ServiceModel;
using System.IO;
using System.Threading;
using SerTypes;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.eRoutesDownloader
{
    /// <summary>
    /// represents a class for downloading logfiles from eRoutes cloud servers
    /// </summary>
    public class ERoutesDownloader
    {
        /// <summary>
        /// cloud login url
        /// </summary>
        private const string LOGIN_URL = "https://logcloud.example/api/webservices/DraraRenServiceV40";
        /// <summary>
        /// eRoutes cookie url
        /// </summary>
        private const string COOKIE_URL = "https://logcloud.example";

        /// <summary>
        /// specifies the web service url to be used
        /// </summary>
        public string WebServiceUrl
        {
            get { return this.serviceUrl; }
            // Clearing the cached proxy makes the next getClient build one for the new address and
            // choose the security mode again.
            set { this.serviceUrl = value; this.client = null; }
        }

        /// <summary>
        /// web service url new downloaders start with (a server setting); the application setting
        /// "ERoutesDownloader.WebServiceUrl" replaces the default
        /// </summary>
        public static string DefaultWebServiceUrl { get; set; } = System.Configuration.ConfigurationManager.AppSettings["ERoutesDownloader.WebServiceUrl"] ?? ERoutesDownloader.LOGIN_URL;

        /// <summary>
        /// specifies the web service url currently in use
        /// </summary>
        private string serviceUrl = DefaultWebServiceUrl;

        /// <summary>
        /// specifies the user which is used to log into the logfile cloud
        /// </summary>
        public string UserName
        {
            get { return this.userName; }
            // The name is copied into a proxy only when getClient builds it, so clearing the cache
            // is what makes a new value take effect.
            set { this.userName = value; this.client = null; }
        }
        /// <summary>
        /// specifies the password which is used to log into the logfile cloud
        /// </summary>
        public string Password
        {
            get { return this.password; }
            // As with UserName, the password reaches the service only through a proxy built after
            // this point.
            set { this.password = value; this.client = null; }
        }
        /// <summary>
        /// specifies the current active user
        /// </summary>
        private string userName;
        /// <summary>
        /// specifies the current password to auth the user
        /// </summary>
        private string password;


        /// <summary>
        /// binding to use for the wcf connection
        /// </summary>
        private BasicHttpBinding binding = new BasicHttpBinding();

        /// <summary>
        /// initialize the downloader and sets all required constraints
        /// </summary> 
        public ERoutesDownloader()
        {
            binding.Name = "DraraRenServiceBinding_v4_0";
            // Transport mode with Basic credentials sends the user name and password as an HTTP
            // Basic header over HTTPS; getClient may switch the mode per address before building a
            // proxy.
            binding.Security.Mode = BasicHttpSecurityMode.Transport;
            binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic;
            binding.Security.Message.ClientCredentialType = BasicHttpMessageCredentialType.UserName;
            // A single getProjectSetting response carries a whole project, including every thermal
            // row, so replies up to 200,000,000 bytes are accepted.
            binding.MaxReceivedMessageSize = 200000000;
        }

        /// <summary>
        /// cached wcf proxy
        /// </summary>
        private DraraRenService_v4_0Client client;

        /// <summary>
        /// Returns the cached proxy, building it on first use after construction or after any URL
        /// or credential change.
        /// </summary>
        private DraraRenService_v4_0Client getClient()
        {
            // The binding is shared by every proxy this instance builds, so its mode is set just
            // before each new proxy is created.
            if (this.client == null)
            {
                // A plain http address (a local service) carries the Basic credentials without TLS.
                binding.Security.Mode = this.serviceUrl.StartsWith("http:", StringComparison.OrdinalIgnoreCase) ? BasicHttpSecurityMode.TransportCredentialOnly : BasicHttpSecurityMode.Transport;
                // The credentials are read at build time; proxies are not refreshed later, which
                // is why the setters drop the cache instead.
                this.client = new DraraRenService_v4_0Client(binding, new EndpointAddress(this.serviceUrl));
                this.client.ClientCredentials.UserName.UserName = this.userName;
                this.client.ClientCredentials.UserName.Password = this.password;
            }
            return this.client;
        }

        /// <summary>
        /// converts from a cloud project to a local logfile
        /// </summary>
        /// <param name="downloadedProj"> the cloud result</param>
        /// <returns></returns>
        LogfileV7 convert(SingleProjectSetting downloadedProj)
        {
            LogfileV7 result = new LogfileV7();

            result.GPSAntennaOffsetFromOuterLeftSensorX = downloadedProj.projectSetting.gpsAntennaOffsetFromOuterLeftSensorX ?? 0.0;
            result.GPSAntennaOffsetFromOuterLeftSensorY = downloadedProj.projectSetting.gpsAntennaOffsetFromOuterLeftSensorY ?? 0.0;

            result.Comment = downloadedProj.projectSetting.comment;
            result.GeneratedBy = "ERoutesDownloader";
            // result was just constructed, so these checks apply the values only where the
            // LogfileV7 constructor left the quality limits at zero or the report name empty.
            if (result.QualityModerate == 0)
            {
                result.QualityModerate = 278;
            }
            if (result.QualityNoSegregation == 0)
            {
                result.QualityNoSegregation = 139;
            }
            if (result.ReportName == String.Empty)
            {
                result.ReportName = "Tex 244-F";
            }
            DateTime creationTime;
            {
                // ToUniversalTime converts according to the value's Kind, treating Local or
                // Unspecified values as this machine's local time; rebuilding from Ticks then
                // marks the value explicitly as Utc.
                var cdt = downloadedProj.projectSetting.creationDate.DateTime;
                var dt = cdt.ToUniversalTime();
                creationTime = new DateTime(dt.Ticks, DateTimeKind.Utc);
            }
            result.CreationDate = creationTime;

            // The offset minutes are cast to int for the bias; no zone name is mapped, so the ID
            // is a fixed placeholder.
            result.TimeZoneBias = (int)downloadedProj.projectSetting.creationDate.OffsetMinutes;
            result.TimeZoneID = "Unknown";
            result.DeviceID = downloadedProj.projectSetting.deviceID;
            result.DistanceCorrectionFactor = downloadedProj.projectSetting.distanceCorrectionFactor ?? 1.0;
            // Scaled by 100, so 0.04 becomes 4; an absent value stays 0.
            result.LayerThickness = (downloadedProj.projectSetting.layerThickness ?? 0.0) * 100;
            result.Lift = downloadedProj.projectSetting.lift ?? 0;
            result.MeasureHeight = downloadedProj.projectSetting.measureHeight ?? 0;
            // An absent provider becomes the enum member with value 0; other numbers are cast
            // without a range check.
            result.MotionDataProviderUsed = (DraraRen.SDK.MotionDataProviders)(downloadedProj.projectSetting.motionDataProviderUsed ?? 0);
            result.NumberOfSensors = downloadedProj.projectSetting.numberOfSensors ?? 0;
            result.OperatorName = downloadedProj.projectSetting.operatorName;
            result.PaverID = downloadedProj.projectSetting.paverID;

            result.PavingWidth = downloadedProj.projectSetting.pavingWidth ?? 0;
            result.RoadwayID = downloadedProj.projectSetting.roadwayID;
            // Scaled by 100 like the layer thickness, whereas segment length below is divided by
            // 100, so 2500 becomes 25.0.
            result.RollingRadius = (downloadedProj.projectSetting.rollingRadius ?? 0) * 100;
            result.SampleRate = downloadedProj.projectSetting.sampleRate ?? 0;
            result.SegmentLength = (downloadedProj.projectSetting.segmentLength ?? 0) / 100.0;
            result.SensorDistance = downloadedProj.projectSetting.spotSpace ?? 0;

            if (downloadedProj.projectSetting.sensorInfos != null &&
                downloadedProj.projectSetting.sensorInfos.Length > 0)
            {
                // Only a non-empty array replaces SensorInfos; otherwise the constructor's value
                // stays. Missing address and index become 0, and a missing status becomes 1, cast
                // through byte to SensorStatus.
                result.SensorInfos =
                    downloadedProj.projectSetting.sensorInfos.Select(minds =>
                        new TELVORIX.PaveIR.PPM.SDK.ThermalSensorInfo()
                        {
                            Address = (uint)(minds.address ?? 0),
                            IndexInThermalRow = minds.indexInThermalRow ?? 0,
                            SensorStatus = (SensorStatus)(byte)(minds.sensorStatus ?? 1)
                        }).ToArray();
            }
            
            // The list is always created, so it is empty rather than null when the project has no
            // entries.
            result.SensorsOffMat = new System.Collections.Generic.List<TELVORIX.PaveIR.PPM.SDK.ISensorOffMat>();
            if (downloadedProj.projectSetting.sensorsOffMat != null)
            {
                // Only entries flagged as off the mat are kept, and each number is reduced by one,
                // so sensor 3 becomes SensorOffMat(2).
                result.SensorsOffMat.AddRange(
                    downloadedProj.projectSetting.sensorsOffMat.Where(s => s.sensorOffMat).Select
                    (s => new SensorOffMat(s.sensorNumber - 1)));
            }

            result.ShouldIgnoreSensors = downloadedProj.projectSetting.shouldIgnoreSensors ?? false;
            result.StartLocation = downloadedProj.projectSetting.startLocation;
            // An absent start station becomes -1, while most other absent numbers become 0.
            result.StartStation = downloadedProj.projectSetting.startStation ?? -1;
            result.StartStationOffset = downloadedProj.projectSetting.startStationOffset ?? 0;
            DateTime startTime;
            {
                var cdt = downloadedProj.projectSetting.startTime.DateTime;
                var dt = cdt.ToUniversalTime();
                startTime = new DateTime(dt.Ticks, DateTimeKind.Utc);
            }
            result.StartTime = startTime;
            result.StationDistance = downloadedProj.projectSetting.stationDistance ?? 0;
            result.StationsAscending = downloadedProj.projectSetting.stationsAscending ?? false;
            result.ThermalDataProviderUsed = (DraraRen.SDK.ThermalDataProviders)(downloadedProj.projectSetting.thermalDataProviderUsed ?? 0);
            // The Guid constructor throws if projectID is null or not a GUID string, which aborts
            // the whole conversion.
            result.UniqueID = new Guid(downloadedProj.projectSetting.projectID);
            result.UseMINDSUpload = true;
            
            // A project without a version is treated as version 1; 7 becomes Version 7.0.
            int version = downloadedProj.projectSetting.version ?? 1; 
            result.Version = new Version(version, 0);
            // If thermalRows is null, Data keeps its constructor value instead of becoming an
            // empty list.
            if (downloadedProj.projectSetting.thermalRows != null)
            {
                result.Data = new System.Collections.Generic.List<ISampleRow>();
                for (int i = 0; i < downloadedProj.projectSetting.thermalRows.Length; ++i)
                {
                    var thermalRow = downloadedProj.projectSetting.thermalRows[i];
                    if (thermalRow == null) continue;
                    // The row index is the array position, so skipped null rows leave gaps in the
                    // numbering.
                    SampleRow sampleRow = new SampleRow(i);
                    sampleRow.SetDistance((thermalRow.distance ?? 0) / 100.0);
                    // A missing coordinate becomes double.MinValue, both here and in the precise
                    // position.
                    sampleRow.SetGPS(thermalRow.gpsLongitude ?? double.MinValue, thermalRow.gpsLatitude ?? double.MinValue);
                    sampleRow.GPSPosition =
                        new GPSPositionPrecise()
                        {
                            GPSLatitudePrecise = thermalRow.gpsLatitude ?? double.MinValue,
                            GPSLongitudePrecise = thermalRow.gpsLongitude ?? double.MinValue,
                            SatelliteCount = (byte)(thermalRow.satelliteCount ?? 0),
                            SignalQuality = (byte)(thermalRow.signalQuality ?? 0)
                        };

                    // Distance and speed are both divided by 100, so 1250 becomes 12.5.
                    sampleRow.SetSpeed((thermalRow.speed ?? 0) / 100.0);
                    // The timestamp and the UTC date-time receive the same converted value.
                    sampleRow.SetTimeStamp(thermalRow.timeStamp.DateTime.ToUniversalTime());
                    sampleRow.SetUtcDateTime(thermalRow.timeStamp.DateTime.ToUniversalTime());

                    if (thermalRow.spots != null)
                    {
                        // Spot values are passed in their array order, so their position in the
                        // array gives their position in the row.
                        var spots = thermalRow.spots.Select(s => s.spotValue).ToArray();
                        sampleRow.CreateSampleSpots(spots);
                    }
                    result.Data.Add(sampleRow);
                }
            }

            if (downloadedProj.projectSetting.paveEvents != null)
            {
                foreach (var projEvent in downloadedProj.projectSetting.paveEvents)
                {
                    TELVORIX.PaveIR.PPM.SDK.PaveEvent paveEvent = new TELVORIX.PaveIR.PPM.SDK.PaveEvent()
                    {
                        EventNr = (DraraRen.SDK.PaveEvents)(projEvent.eventNr ?? 0),
                        Text = projEvent.text ?? String.Empty,
                        TimeStamp = new DateTime(projEvent.timeStamp.DateTime.ToUniversalTime().Ticks, DateTimeKind.Utc)
                    };
                    // Events are appended to the PaveEvents collection the new LogfileV7 already
                    // holds; a missing number becomes 0 and missing text an empty string.
                    result.PaveEvents.Add(paveEvent);
                }
            }

            if (downloadedProj.projectSetting.weatherData != null && downloadedProj.projectSetting.weatherData.Length > 0)
            {
                result.WeatherSnapshots_Original = downloadedProj.projectSetting.weatherData.Select
                    (w => new SerTypes.WeatherData
                        {
                            AirHumidity = w.airHumidity ?? 0,
                            AirPressure = w.airPressure ?? 0,
                            AirTemperature = w.airTemperature ?? 0,
                            Distance = w.distance ?? 0,
                            GPSPosition = (w.gpsAltitude != null && w.gpsLatitude != null && w.gpsLongitude != null) ? 
                                          new GPSPosition(w.gpsLatitude.Value, w.gpsLongitude.Value, w.gpsAltitude.Value) : null,
                            TimeStamp = new DateTime(w.timeStamp.DateTime.ToUniversalTime().Ticks, DateTimeKind.Utc),
                            WindSpeed = w.windSpeed ?? 0
                        }
                        ).ToList();
            }

            return result;
        }

        /// <summary>
        /// returns all projects which are between the 2 given dates
        /// </summary>
        /// <param name="from">specifies the start point in time</param>
        /// <param name="to">specifies the end point in time</param>
        /// <returns></returns>
        public ProjectSetting[] GetAvailableProjects(String domainId, DateTime from, DateTime to)
        {
            // The dates are sent as given, with no conversion of their Kind.
            getProjectSettings request = new getProjectSettings() { domainID = domainId, startDateTime = from, endDateTime = to };
            var result = this.getClient().getProjectSettings(request);
            return result;
        }

        /// <summary>
        /// downloads a logfile from a project settings and stores it to a physic file
        /// </summary>
        /// <param name="setting">specifies the project to the logfile</param>
        /// <param name="filePath">specifies the file to write to</param>
        public void DownloadProject(ProjectSetting setting, String filePath)
        {
            // Fetches and converts first, so a service or conversion failure leaves any existing
            // file untouched.
            var localResult = this.DownloadProject(setting);
            localResult.FileName = filePath;
            if (File.Exists(localResult.FileName))
                File.Delete(localResult.FileName);
            // BeginWrite runs in the background; the loop polls every 100 ms and blocks the caller
            // until writing finishes or reports an error.
            LogfileStreamingResult streamResult = localResult.BeginWrite(null);
            while (streamResult.IsFinished == false)
            {
                if (streamResult.IsError)
                {
                    throw new Exception("Could not write pave project to file", streamResult.Error);
                }
                Thread.Sleep(100);
            }
            // Checked again after the loop because an error may be reported together with
            // completion, ending the loop before the inner check sees it.
            if (streamResult.IsError)
            {
                throw new Exception("Could not write pave project to file", streamResult.Error);
            }
        }
        
        /// <summary>
        /// downloads a logfile from a project settings 
        /// </summary>
        /// <param name="setting">specifies the project to the logfile</param>
        /// <returns></returns>
        public LogfileV7 DownloadProject(ProjectSetting setting)
        {
            getProjectSetting fetch = new getProjectSetting();
            // setting.domain must not be null; the listed setting supplies only the IDs, and the
            // full project is fetched again.
            fetch.domainID = setting.domain.domainID;
            fetch.projectID = setting.projectID;

            var result = this.getClient().getProjectSetting(fetch);
            return convert(result);
        }
    }
}
