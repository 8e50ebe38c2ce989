/*
 * Holds the descriptive data of a paving measurement project and derives station numbers and
 * sensor-based widths from it. A fluent builder fills one internal instance field by field, and
 * Create hands out a clone, so each created object is separate from the builder's working copy,
 * though array fields are shared by reference. Clone also rebuilds the station table from the
 * project range and station spacing, so an instance made with the internal constructor keeps an
 * empty Stations array until it is cloned. The sensor visibility array drives the ignored-sensor
 * counts and the widths derived from them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Device.Location;
using System.Runtime.CompilerServices;
using Telvorix.WebAccess.Configuration;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
  public class ProjectMetaInformationBuilder
  {
    /// <summary>
    /// Working copy changed by every Set method; it is never handed out directly, because Create
    /// and the copying constructor both go through Clone.
    /// </summary>
    ProjectMetaInformation meta;

    /// <summary>
    /// Fleet may be left null; Clone copies it as is.
    /// </summary>
    public ProjectMetaInformationBuilder ( Guid id, string fileName, UrlConfigEntry fleet = null )
    {
      meta = new ProjectMetaInformation { projectId = id, fileName = fileName, fleet = fleet };
    }

    public ProjectMetaInformationBuilder SetLocation ( GeoCoordinate location, string roadwayId, string locationId, string layer )
    {
      meta.projectLocation = location;
      meta.roadWayId = roadwayId;
      meta.locationId = locationId;
      meta.layer = layer;

      return this;
    }

    public ProjectMetaInformationBuilder SetComment ( string comment )
    {
      meta.comment = comment;

      return this;
    }

    public ProjectMetaInformationBuilder SetUserComment ( string comment )
    {
      meta.userComment = comment;

      return this;
    }

    /// <summary>
    /// The bias is in minutes and is added to each date here; the timeZoneBias field itself is not
    /// touched by this method.
    /// </summary>
    public ProjectMetaInformationBuilder SetDates ( DateTime creationDate, DateTime startDate, DateTime endDate, bool isFinished, int timeZoneBias = 0 )
    {
      meta.creationDate = creationDate.AddMinutes(timeZoneBias);
      meta.startDate = startDate.AddMinutes(timeZoneBias);
      // DateTime.MinValue is kept unchanged rather than shifted, since AddMinutes with a negative
      // bias on MinValue would throw ArgumentOutOfRangeException.
      if (endDate > DateTime.MinValue)
      {
        meta.endDate = endDate.AddMinutes(timeZoneBias);
      }
      else
      {
        meta.endDate = endDate;
      }
      meta.isFinished = isFinished;

      return this;
    }

    public ProjectMetaInformationBuilder SetPaverId ( string paverId, string operatorName, string crewId )
    {
      meta.paverId = paverId;
      meta.operatorName = operatorName;
      meta.crewId = crewId;

      return this;
    }

    /// <summary>
    /// Sets projectStartDistance and projectEndDistance, which feed the station table built in
    /// setupStations and GetStationAtDistance, unlike SetRange below.
    /// </summary>
    public ProjectMetaInformationBuilder SetProjectStartRange ( double startDistance, double endDistance )
    {
      meta.projectStartDistance = startDistance;
      meta.projectEndDistance = endDistance;

      return this;
    }

    /// <summary>
    /// totalDistance is derived here, e.g. 120 to 450 gives 330; it is not recomputed if the fields
    /// change otherwise.
    /// </summary>
    public ProjectMetaInformationBuilder SetRange ( double startDistance, double endDistance )
    {
      meta.startDistance = startDistance;
      meta.endDistance = endDistance;
      meta.totalDistance = endDistance - startDistance;

      return this;
    }
    
    public ProjectMetaInformationBuilder SetVisibleSensors ( Boolean[] visibleSensors )
    {
      meta.displayedSensors = visibleSensors;

      return this;
    }

    public ProjectMetaInformationBuilder SetPavingWidth ( double pavingWidth )
    {
      meta.pavingWidth = pavingWidth;

      return this;
    }

    public ProjectMetaInformationBuilder SetStationData ( int startStation, double startStationOffset, double stationDistance, bool stationsAscending )
    {
      meta.startStation = startStation;
      meta.startStationOffset = startStationOffset;
      meta.stationDistance = stationDistance;
      meta.stationsAscending = stationsAscending;

      return this;
    }

    public ProjectMetaInformationBuilder SetScreedData ( double baseScreedWidth, double leftFixed, double rightFixed )
    {
      meta.screedWidthBase = baseScreedWidth;
      meta.screedWidthFixedLeft = leftFixed;
      meta.screedWidthFixedRight = rightFixed;

      return this;
    }

    /// <summary>
    /// ToArray takes a snapshot, so later changes to the passed list do not reach the metadata; a
    /// null list throws ArgumentNullException.
    /// </summary>
    public ProjectMetaInformationBuilder SetMarkers ( IList<ProfileMarker> markers )
    {
      meta.markers = markers.ToArray();

      return this;
    }

    public ProjectMetaInformationBuilder SetPointsOfInterest(IList<PointOfInterest> pois)
    {
      meta.pointsOfInterest = pois.ToArray();

      return this;
    }

    public ProjectMetaInformationBuilder SetFilterSetting(Boolean useFilter)
    {
      meta.useFilter = useFilter;

      return this;
    }

    public ProjectMetaInformationBuilder SetSegmentLength(double segmentLength)
    {
      meta.segmentLength = segmentLength;

      return this;
    }

    public ProjectMetaInformationBuilder SetSensorMetrics(double spotDistance)
    {
      meta.spotDistance = spotDistance;

      return this;
    }

    /// <summary>
    /// Clones the given object so that Set calls on this builder never change the caller's
    /// instance.
    /// </summary>
    public ProjectMetaInformationBuilder(ProjectMetaInformation meta)
    {
      this.meta = (ProjectMetaInformation)meta.Clone();
    }

    /// <summary>
    /// Each call returns a new clone, so the builder can keep being changed and reused without
    /// affecting objects already created.
    /// </summary>
    public ProjectMetaInformation Create ()
    {
      return (ProjectMetaInformation) meta.Clone();
    }
  }

  public class ProjectMetaInformation : ICloneable
  {
    internal UrlConfigEntry fleet;
    internal string fileName;
    internal Guid projectId;
    internal Boolean isFinished;
    internal GeoCoordinate projectLocation;
    internal DateTime startDate;
    internal DateTime endDate;
    internal DateTime creationDate;
    internal string paverId;
    internal string crewId;
    internal string roadWayId;
    internal string locationId;
    internal string operatorName;
    internal string comment;
    internal string userComment;
    internal string layer;
    internal double startDistance;
    internal double endDistance;
    internal double totalDistance;
    internal double pavingWidth;
    internal double screedWidthBase;
    internal double screedWidthFixedLeft;
    internal double screedWidthFixedRight;
    internal double segmentLength;
    internal Boolean[] displayedSensors;
    internal Boolean useFilter;
    internal double projectStartDistance;
    internal double projectEndDistance;
    internal double spotDistance;
    internal int startStation;
    internal double stationDistance;
    internal double startStationOffset;
    internal Boolean stationsAscending;

    internal int timeZoneBias;

    public Guid Id { get { return projectId; } }
    public Boolean IsFiltered { get { return useFilter; } }
    public string RoadWayId { get { return roadWayId; } }
    public string LocationId { get { return locationId; } }
    public string Operator { get { return operatorName; } }
    public string FileName { get { return fileName; } }
    public string PaverId { get { return paverId; } }
    public string CrewId { get { return crewId; } }
    public string Comment { get { return comment; } }
    public string UserComment { get { return userComment; } }
    public string Layer { get { return layer; } }
    public DateTime StartDate { get { return startDate; } }
    public DateTime CreationDate { get { return creationDate; } }
    public double StartDistance { get { return startDistance; } }
    public double EndDistance { get { return endDistance; } }
    public double TotalDistance { get { return totalDistance; } }
    public double PavingWidth { get { return pavingWidth; } }
    public double ScreedWidthBase { get { return screedWidthBase; } }
    public double ScreedWidthFixedLeft { get { return screedWidthFixedLeft; } }
    public double ScreedWidthFixedRight { get { return screedWidthFixedRight; } }
    public double SegmentLength { get { return segmentLength; } }
    public double SpotDistance { get { return spotDistance; } }

    public int StartStation { get { return startStation; } }
    public double StationDistance { get { return stationDistance; } }
    public double StartStationOffset { get { return startStationOffset; } }
    public Boolean StationsAscending { get { return stationsAscending; } }
    /// <summary>
    /// Returns a copy so callers cannot change the stored array; this throws if no sensor array was
    /// ever set.
    /// </summary>
    public Boolean[] DisplayedSensors { get { return (Boolean[])displayedSensors.Clone(); } }
    public int TimeZoneBias { get { return timeZoneBias; } }
    public ProfileMarker[] Markers { get { return markers; } }
    /// <summary>
    /// Filters the markers down to those of type Ignored, building a new array on each call.
    /// </summary>
    public ProfileMarker[] IgnoredAreas { get { return markers.Where(item => item.MarkerType == ProfileMarkerType.Ignored).ToArray(); } }

    public PointOfInterest[] PointsOfInterest { get { return pointsOfInterest; } }
    public UrlConfigEntry Fleet { get { return fleet; } }
    public GeoCoordinate ProjectLocation { get { return projectLocation; } }
    public ProfileStation[] Stations { get { return stations; } }
    /// <summary>
    /// Starts empty and stays empty unless setupStations runs with a nonzero project length and
    /// station distance.
    /// </summary>
    internal ProfileStation[] stations = new ProfileStation[0];
    
    internal ProfileMarker[] markers = new ProfileMarker[0];
    internal PointOfInterest[] pointsOfInterest = new PointOfInterest[0];

    /// <summary>
    /// Leaves every field at its default; used by the builder and by Clone.
    /// </summary>
    internal ProjectMetaInformation()
    {
    }

    /// <summary>
    /// Sets only identity, location, paver, road, operator and the two dates; every other field
    /// keeps its default and no station table is built.
    /// </summary>
    ProjectMetaInformation ( UrlConfigEntry fleet, Guid id, GeoCoordinate location, string paverId, string roadId, string operatorName, DateTime creationDate, DateTime startTime )
    {
      this.fleet = fleet;
      this.projectId = id;
      this.projectLocation = location;
      this.paverId = paverId;
      this.roadWayId = roadId;
      this.operatorName = operatorName;
      this.creationDate = creationDate;
      this.startDate = startTime;
    }

    ProjectMetaInformation ( string fileName, Guid id, GeoCoordinate location, string paverId, string roadId, string operatorName, DateTime creationDate, DateTime startTime )
    {
      this.fileName = fileName;
      this.projectId = id;
      this.projectLocation = location;
      this.paverId = paverId;
      this.roadWayId = roadId;
      this.operatorName = operatorName;
      this.creationDate = creationDate;
      this.startDate = startTime;
    }
    
    
    /// <summary>
    /// Converts a distance to a fractional station number, e.g. projectStartDistance 100, offset
    /// 20, spacing 50, startStation 10, distance 245: (245 - 100 - 20) / 50 = 2.5, giving 12.5 when
    /// ascending and 7.5 when descending.
    /// </summary>
    public double GetStationAtDistance(double distance)
    {
      double stationAtProjectStart = stationsAscending ? 1 : -1;
      stationAtProjectStart *= (distance - projectStartDistance - startStationOffset) / stationDistance;
      stationAtProjectStart = startStation + stationAtProjectStart;
      return stationAtProjectStart;
    }

    /// <summary>
    /// Copies fields one by one; displayedSensors, markers and pointsOfInterest are array
    /// references, so the clone shares those arrays with this instance.
    /// </summary>
    public object Clone ()
    {
      ProjectMetaInformation result = new ProjectMetaInformation();
      result.comment = comment;
      result.creationDate = creationDate;
      result.crewId = crewId;
      result.displayedSensors = displayedSensors;
      result.endDate = endDate;
      result.endDistance = endDistance;
      result.fileName = fileName;
      result.fleet = fleet;
      result.isFinished = isFinished;
      result.layer = layer;
      result.locationId = locationId;
      result.markers = markers;
      result.operatorName = operatorName;
      result.paverId = paverId;
      result.pavingWidth = pavingWidth;
      result.projectId = projectId;
      result.projectLocation = projectLocation;
      result.projectStartDistance = projectStartDistance;
      result.projectEndDistance = projectEndDistance;
      result.pointsOfInterest = pointsOfInterest;
      result.roadWayId = roadWayId;
      result.screedWidthBase = screedWidthBase;
      result.screedWidthFixedLeft = screedWidthFixedLeft;
      result.screedWidthFixedRight = screedWidthFixedRight;
      result.segmentLength = segmentLength;
      result.spotDistance = spotDistance;
      result.startDate = startDate;
      result.startDistance = startDistance;
      result.startStation = startStation;
      result.startStationOffset = startStationOffset;
      result.stationDistance = stationDistance;
      result.stationsAscending = stationsAscending;
      result.timeZoneBias = timeZoneBias;
      result.totalDistance = totalDistance;
      result.useFilter = useFilter;
      result.userComment = userComment;
      // Must run after the range and station fields are copied, because it reads them to build the
      // clone's station table.
      result.setupStations();

      return result;
    }

    /// <summary>
    /// Builds one ProfileStation per spacing across the project length, numbering from startStation
    /// up or down.
    /// </summary>
    void setupStations()
    {
      double projectLength = projectEndDistance - projectStartDistance;
      // A zero length or zero spacing returns early, leaving the previous station array, which
      // avoids dividing by zero below.
      if (projectLength == 0 || stationDistance == 0)
        return;

      // Counts both ends, e.g. length 1000 with spacing 100 gives 11 stations.
      int numStations = (int) (projectLength / stationDistance) + 1;
      ProfileStation[] stationsResult = new ProfileStation[numStations];

      // The first station position is the offset reduced modulo the spacing, e.g. offset 30,
      // project start 0, spacing 100 gives stations at 30, 130, 230 and onward.
      double currentDistance = (startStationOffset + projectStartDistance) % stationDistance;
      int increment = stationsAscending ? 1 : -1;
      int stationNumber = startStation;

      for (int i = 0; i < numStations; ++i)
      {
        stationsResult[i] = new ProfileStation(stationNumber, currentDistance);
        currentDistance += stationDistance;
        stationNumber += increment;
      }

      stations = stationsResult;
    }

    /// <summary>
    /// Counts leading hidden sensors, e.g. [false, false, true, true, true, false] gives 2; if none
    /// is visible the result is 0, not the array length.
    /// </summary>
    public int GetIgnoredSensorsAtStart ()
    {

      for ( int i = 0; i < displayedSensors.Length; ++i )
      {
        if ( displayedSensors[i] )
        {
          return i;
        }
      }

      return 0;
    }

    /// <summary>
    /// Counts trailing hidden sensors from the end; the same example gives 1, and an all-hidden
    /// array again gives 0.
    /// </summary>
    public int GetIgnoredSensorsAtEnd ()
    {
      for ( int i = 0; i < displayedSensors.Length; ++i )
      {
        int reverseIndex = displayedSensors.Length - 1 - i;
        if ( displayedSensors[reverseIndex] )
        {
          return i;
        }
      }

      return 0;
    }

    /// <summary>
    /// Scales the ignored count by paving width per sensor, e.g. width 6.0 with six sensors and two
    /// hidden at the start gives 2.0.
    /// </summary>
    public double GetIgnoredWidthAtStart ()
    {
      int sensors = GetIgnoredSensorsAtStart();
      return pavingWidth * sensors / displayedSensors.Length;
    }

    public double GetIgnoredWidthAtEnd ()
    {
      int sensors = GetIgnoredSensorsAtEnd();
      return pavingWidth * sensors / displayedSensors.Length;
    }

    /// <summary>
    /// Subtracts both ignored ends from the sensor count; the example above leaves 3 of 6 sensors,
    /// so width 6.0 yields 3.0, and an all-hidden array yields the full paving width.
    /// </summary>
    public double GetAnalysedWidth ()
    {
      int sensors = displayedSensors.Length - GetIgnoredSensorsAtStart() - GetIgnoredSensorsAtEnd();
      return pavingWidth * sensors / displayedSensors.Length;
    }
  }
}
