using System;
using System.Linq;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Read access to one project. GetRowForRelativeDistance clamps its argument, so -0.2 acts as 0
    /// and 1.5 as 1, while 0.5 returns the row halfway through. GetRowAtDistance takes an absolute
    /// distance from 0 up to the project length. NewSDKThermalProfileResult uses MetaInformation to
    /// turn row distances into stations.
    /// </summary>
    public interface IProjectDataProvider
    {
        /// <summary>
        /// Events, which should trigger if an update of the data contained with this project occur.
        /// </summary>
        event ProjectsChangedEventHandler OnProjectDataChanged;

        /// <summary>
        /// Gets a bounding area describing in which area the project is located.
        /// </summary>
        GeoFence BoundingArea { get; }

        /// <summary>
        /// Gets project specific user settings. For example settings define from which track the project was taken from.
        /// </summary>
        ProjectUserSettings ProjectUserSettings { get; }

        /// <summary>
        /// Gets information from a project like a project ID, description ... .
        /// </summary>
        ProjectMetaInformation MetaInformation { get; }

        /// <summary>
        /// Gets the original logfile.
        /// </summary>
        DraraRen.SDK.Formatting.ProjectFile ProjectFile { get; }

        /// <summary>
        /// Gets all the segments contained within this project.
        /// </summary>
        ProfileSegment[] ProfileSegments { get; }

        /// <summary>
        /// Gets every single row the project contains.
        /// </summary>
        ProfileRow[] ProfileRows { get; }

        /// <summary>
        /// Gets sensor information. The index at a sensor tells for which row or spot the sensor information is relevant.
        /// </summary>
        SingleIRSensor[] Sensors { get; }

        /// <summary>
        /// Gets weather data contained within the project.
        /// </summary>
        WeatherInfo[] WeatherData { get; }

        /// <summary>
        /// Gets positions where the typical paver was standing still for a while.
        /// </summary>
        PaverStop[] PaverStops { get; }

        /// <summary>
        /// Returns the ProfileRow being recorded at a certain relative position of a project.
        /// </summary>
        /// <param name="relativeDistance">Relative distance within the range 0..1. Every value that is outside this range gets clamped.</param>
        /// <returns>The ProfileRow that is located at that position.</returns>
        ProfileRow GetRowForRelativeDistance(double relativeDistance);

        /// <summary>
        /// Returns the ProfileRow being recorded at a very specific distance of the project.
        /// </summary>
        /// <param name="distance">Distance as a float value within the range 0..ProjectLength.</param>
        /// <returns>The ProfileRow that is located at that position.</returns>
        ProfileRow GetRowAtDistance(double distance);

        
        /// <summary>
        /// Sets a comment of the user for this project.
        /// </summary>
        void SetUserComment(String comment);
    }
}
