// The rest of the eRoutes DraraRen service v4 proxy beside Reference.cs and DraraRenService_v4_0.cs: the
// WCF client, its message contracts and the data and fault types. No WSDL is in the repository,
// so the shapes are written from their callers (ERoutesDownloader and the VB file source
// manager and view model). Numbers are scaled as in the SerTypes records: distances and speeds
// in 1/100, temperatures in 1/10 °C, weather positions in 1e-5 degrees.
using System;
using System.ServiceModel;
using System.Xml.Serialization;

namespace TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4
{
    /// <summary>
    /// Holds the two XML namespaces the serializer matches elements against. Request and response
    /// wrappers and the two request types use Service, while the data and fault types use Common.
    /// XmlSerializer skips elements whose namespace does not match, so a wrong value here leaves
    /// the fields at their defaults rather than failing.
    /// </summary>
    internal static class Namespaces
    {
        internal const string Service = "http://eRoutes.info/webservices/DraraRenService-v4/";
        internal const string Common = "http://eRoutes.info/webservices/schema/Common-v9/";
    }

    public partial class DraraRenService_v4_0Client : ClientBase<DraraRenService_v4_0>, DraraRenService_v4_0
    {
        /// <summary>
        /// Both the binding and the endpoint address must be supplied, because this class shows no
        /// constructor that reads either from configuration.
        /// </summary>
        public DraraRenService_v4_0Client(System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress)
            : base(binding, remoteAddress)
        {
        }

        /// <summary>
        /// Explicit interface implementation that passes the message-contract request straight to
        /// the channel proxy ClientBase builds from the binding and address.
        /// </summary>
        getProjectSettingsResponse DraraRenService_v4_0.getProjectSettings(getProjectSettingsRequest request)
        {
            return base.Channel.getProjectSettings(request);
        }

        /// <summary>
        /// Wraps the body object in a request contract, calls the operation through the interface,
        /// and returns the array from the response. The cast is needed because the explicit
        /// implementation shares this method's name and can only be reached through the interface
        /// type.
        /// </summary>
        public ProjectSetting[] getProjectSettings(getProjectSettings getProjectSettings)
        {
            return ((DraraRenService_v4_0)this).getProjectSettings(new getProjectSettingsRequest(getProjectSettings)).getProjectSettingsResponse1;
        }

        /// <summary>
        /// Same forwarding as getProjectSettings, for the single-project operation.
        /// </summary>
        getProjectSettingResponse DraraRenService_v4_0.getProjectSetting(getProjectSettingRequest request)
        {
            return base.Channel.getProjectSetting(request);
        }

        /// <summary>
        /// Unwraps twice in effect: the response contract holds a SingleProjectSetting, and the
        /// caller still has to read its projectSetting field.
        /// </summary>
        public SingleProjectSetting getProjectSetting(getProjectSetting getProjectSetting)
        {
            return ((DraraRenService_v4_0)this).getProjectSetting(new getProjectSettingRequest(getProjectSetting)).getProjectSettingResponse1;
        }
    }

    [MessageContract(IsWrapped = false)]
    public partial class getProjectSettingsRequest
    {
        /// <summary>
        /// With IsWrapped false, this member is the body element itself, named after the field
        /// because no Name is given.
        /// </summary>
        [MessageBodyMember(Namespace = Namespaces.Service, Order = 0)]
        public getProjectSettings getProjectSettings;

        public getProjectSettingsRequest() { }

        public getProjectSettingsRequest(getProjectSettings getProjectSettings) { this.getProjectSettings = getProjectSettings; }
    }

    [MessageContract(IsWrapped = false)]
    public partial class getProjectSettingsResponse
    {
        /// <summary>
        /// Name restores the element name "getProjectSettingsResponse". The field needs the 1
        /// suffix because C# forbids a member named like its enclosing class. Each array item is
        /// read from a projectSetting element in the Common namespace.
        /// </summary>
        [MessageBodyMember(Name = "getProjectSettingsResponse", Namespace = Namespaces.Service, Order = 0)]
        [XmlArrayItem("projectSetting", Namespace = Namespaces.Common, IsNullable = false)]
        public ProjectSetting[] getProjectSettingsResponse1;
    }

    [MessageContract(IsWrapped = false)]
    public partial class getProjectSettingRequest
    {
        [MessageBodyMember(Namespace = Namespaces.Service, Order = 0)]
        public getProjectSetting getProjectSetting;

        /// <summary>
        /// Leaves the body null; the other constructor is the one the client uses.
        /// </summary>
        public getProjectSettingRequest() { }

        public getProjectSettingRequest(getProjectSetting getProjectSetting) { this.getProjectSetting = getProjectSetting; }
    }

    [MessageContract(IsWrapped = false)]
    public partial class getProjectSettingResponse
    {
        /// <summary>
        /// Same renaming as the list response, for the same C# naming rule.
        /// </summary>
        [MessageBodyMember(Name = "getProjectSettingResponse", Namespace = Namespaces.Service, Order = 0)]
        public SingleProjectSetting getProjectSettingResponse1;
    }

    /// <summary>Lists the projects of a domain that started between the two dates.</summary>
    [XmlType(Namespace = Namespaces.Service)]
    public partial class getProjectSettings
    {
        public string domainID;
        /// <summary>
        /// XmlSerializer writes the zone from DateTime.Kind: Utc adds Z, Local adds the machine
        /// offset, and Unspecified adds nothing. The Kind of both dates therefore decides what the
        /// service receives.
        /// </summary>
        public DateTime startDateTime;
        public DateTime endDateTime;
    }

    /// <summary>Fetches one whole project with its rows, events and weather data.</summary>
    [XmlType(Namespace = Namespaces.Service)]
    public partial class getProjectSetting
    {
        /// <summary>
        /// A null string is omitted from the request rather than sent as an empty element.
        /// </summary>
        public string domainID;
        public string projectID;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class SingleProjectSetting
    {
        /// <summary>
        /// Stays null if the response has no projectSetting element.
        /// </summary>
        public ProjectSetting projectSetting;
    }

    /// <summary>
    /// A project's settings. The list call fills the overview fields (projectID, times, roadway,
    /// comment, start location, domain); the single call fills the rest as well.
    /// </summary>
    [XmlType(Namespace = Namespaces.Common)]
    public partial class ProjectSetting
    {
        public string projectID;
        public projectDomain domain;
        /// <summary>
        /// Inside this namespace, DateTimeOffset resolves to the class declared below, not
        /// System.DateTimeOffset, because types of the enclosing namespace take precedence over
        /// using directives.
        /// </summary>
        public DateTimeOffset startTime;
        public DateTimeOffset lastModifiedDateTime;
        public DateTimeOffset creationDate;
        public string roadwayID;
        public string comment;
        public string startLocation;
        public string operatorName;
        public string deviceID;
        public string paverID;
        /// <summary>
        /// For every field marked like this, an absent element and one marked xsi:nil both read as
        /// null. A null value is written back as xsi:nil.
        /// </summary>
        [XmlElement(IsNullable = true)] public int? version;
        [XmlElement(IsNullable = true)] public double? gpsAntennaOffsetFromOuterLeftSensorX;
        [XmlElement(IsNullable = true)] public double? gpsAntennaOffsetFromOuterLeftSensorY;
        [XmlElement(IsNullable = true)] public double? distanceCorrectionFactor;
        [XmlElement(IsNullable = true)] public double? layerThickness;
        [XmlElement(IsNullable = true)] public int? lift;
        [XmlElement(IsNullable = true)] public double? measureHeight;
        [XmlElement(IsNullable = true)] public int? motionDataProviderUsed;
        [XmlElement(IsNullable = true)] public int? thermalDataProviderUsed;
        [XmlElement(IsNullable = true)] public int? numberOfSensors;
        [XmlElement(IsNullable = true)] public double? pavingWidth;
        [XmlElement(IsNullable = true)] public double? rollingRadius;
        [XmlElement(IsNullable = true)] public double? sampleRate;
        [XmlElement(IsNullable = true)] public int? segmentLength;
        [XmlElement(IsNullable = true)] public double? spotSpace;
        [XmlElement(IsNullable = true)] public bool? shouldIgnoreSensors;
        [XmlElement(IsNullable = true)] public double? startStation;
        [XmlElement(IsNullable = true)] public double? startStationOffset;
        [XmlElement(IsNullable = true)] public double? stationDistance;
        [XmlElement(IsNullable = true)] public bool? stationsAscending;
        /// <summary>
        /// An absent wrapper element leaves the array null rather than empty, so callers must check
        /// for null before iterating. The same holds for the four arrays below.
        /// </summary>
        [XmlArrayItem("sensorInfo", IsNullable = false)] public projectSensorInfo[] sensorInfos;
        [XmlArrayItem("sensor", IsNullable = false)] public projectSensorOffMat[] sensorsOffMat;
        [XmlArrayItem("thermalRow")] public projectThermalRow[] thermalRows;
        [XmlArrayItem("paveEvent", IsNullable = false)] public projectPaveEvent[] paveEvents;
        [XmlArrayItem("weather", IsNullable = false)] public projectWeatherData[] weatherData;
    }

    /// <summary>System.DateTimeOffset as the service sends it: date and time plus the offset in minutes.</summary>
    [XmlType(Namespace = "http://schemas.datacontract.org/2004/07/System")]
    public partial class DateTimeOffset
    {
        public DateTime DateTime;
        /// <summary>
        /// Whole minutes east of UTC as a short, e.g. +02:00 is 120 and -05:30 is -330.
        /// </summary>
        public short OffsetMinutes;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectDomain
    {
        /// <summary>
        /// The domain ID sits inside its own domain element rather than directly on the project.
        /// </summary>
        public string domainID;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectSensorInfo
    {
        [XmlElement(IsNullable = true)] public long? address;
        [XmlElement(IsNullable = true)] public int? indexInThermalRow;
        [XmlElement(IsNullable = true)] public int? sensorStatus;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectSensorOffMat
    {
        /// <summary>One-based sensor number.</summary>
        public int sensorNumber;
        /// <summary>
        /// Not nullable, so a missing element reads as false; a missing sensorNumber likewise reads
        /// as 0, outside the one-based range.
        /// </summary>
        public bool sensorOffMat;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectThermalRow
    {
        public DateTimeOffset timeStamp;
        [XmlElement(IsNullable = true)] public int? distance;
        /// <summary>
        /// Scaled by 1/100 as the header notes, e.g. 250 means 2.50 in the caller's unit.
        /// </summary>
        [XmlElement(IsNullable = true)] public int? speed;
        [XmlElement(IsNullable = true)] public double? gpsLatitude;
        [XmlElement(IsNullable = true)] public double? gpsLongitude;
        [XmlElement(IsNullable = true)] public int? satelliteCount;
        [XmlElement(IsNullable = true)] public int? signalQuality;
        /// <summary>
        /// One spot element per temperature; with the 1/10 °C scale, a spotValue of 1453 means
        /// 145.3 °C.
        /// </summary>
        [XmlArrayItem("spot", IsNullable = false)] public projectThermalSpot[] spots;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectThermalSpot
    {
        /// <summary>Temperature in 1/10 °C.</summary>
        public short spotValue;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectPaveEvent
    {
        public DateTimeOffset timeStamp;
        /// <summary>
        /// Nullable, so an event without a number reads as null rather than 0.
        /// </summary>
        [XmlElement(IsNullable = true)] public int? eventNr;
        public string text;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class projectWeatherData
    {
        public DateTimeOffset timeStamp;
        [XmlElement(IsNullable = true)] public int? distance;
        [XmlElement(IsNullable = true)] public short? airHumidity;
        [XmlElement(IsNullable = true)] public short? airPressure;
        /// <summary>
        /// In 1/10 °C and held in a short, e.g. 215 means 21.5 °C.
        /// </summary>
        [XmlElement(IsNullable = true)] public short? airTemperature;
        [XmlElement(IsNullable = true)] public short? windSpeed;
        /// <summary>
        /// An integer in 1e-5 degrees, unlike the double positions of projectThermalRow, e.g.
        /// 5212345 means 52.12345°.
        /// </summary>
        [XmlElement(IsNullable = true)] public int? gpsLatitude;
        [XmlElement(IsNullable = true)] public int? gpsLongitude;
        [XmlElement(IsNullable = true)] public int? gpsAltitude;
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class permissionDeniedFault
    {
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class invalidArgumentsFault
    {
    }

    [XmlType(Namespace = Namespaces.Common)]
    public partial class tooMuchDataFault
    {
    }
}
