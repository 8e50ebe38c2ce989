/*
 * Holds the user's display, filter and last-used settings in memory and keeps them in a text file
 * with one "key;value" line per setting. Most property setters store the value and then call
 * fireSettingsChanged. That method rewrites the file and raises OnSettingsChanged, unless
 * SuspendEvents is active; then the change is only marked pending until ResumeEvents raises one
 * combined event. The last-used properties and the filter levels call persist directly and raise
 * no event. Load reads the file back into the fields without raising events, and both Load and
 * persist do nothing when no file path was given.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Stores the application settings and creates events, if the values are changed.
	/// </summary>
	public class ApplicationSettings
	{
        /// <summary>
        /// Load and persist catch every exception and only log it here, so callers never see file
        /// or parse errors.
        /// </summary>
        private readonly Logger logger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Set by SuspendEvents and cleared by ResumeEvents; while true, fireSettingsChanged only
		/// records that a change happened.
		/// </summary>
		bool eventsSuspended = false;
		/// <summary>
		/// True when at least one change arrived while events were suspended, so ResumeEvents knows
		/// whether to raise the event at all.
		/// </summary>
		bool eventsPending = false;
		/// <summary>
		/// Sticky flag for the next raised event: once any change asks for a reload, it stays true
		/// until the event is raised, even if later changes do not ask for one.
		/// </summary>
		bool pendingEventReloadRequired = false;
		/// <summary>
		/// German culture for the persisted doubles and the month date, so 12.5 is written as
		/// "12,5"; the comma does not clash with the ';' field separator.
		/// </summary>
		readonly CultureInfo persistingCulture = new CultureInfo("de");
		/// <summary>
		/// May be null; then the settings live only in memory and Load and persist return at once.
		/// </summary>
		string filePath;

		/// <summary>
		/// Informs subscribers of new or changed application settings.
		/// </summary>
		public event SettingsChangedEventHandler OnSettingsChanged;
        
        /// <summary>
        /// Levels keyed by filter type, stored in the file as lines with the FILTER_LEVEL_TAG
        /// prefix; a type that was never set reads as 0 through GetFilterLevel.
        /// </summary>
        Dictionary<string, int> filterLevels = new Dictionary<string, int>();
        double profileMinTemperature;

        /// <summary>
        /// Lower end of temperature display range in °C
        /// </summary>
        public double ProfileMinTemperature
        {
            get { return profileMinTemperature; }
            set
            {
                // Like most setters here, this one persists and notifies on every assignment, even
                // when the new value equals the old one.
                profileMinTemperature = value;
                fireSettingsChanged();
            }
        }

        double profileMaxTemperature;

        /// <summary>
        /// Upper end of temperature display range in °C.
        /// </summary>
        public double ProfileMaxTemperature
        {
            get { return profileMaxTemperature; }
            set
            {
                profileMaxTemperature = value;
                fireSettingsChanged();
            }
        }

        double profileMinThickness;


        /// <summary>
        /// Lower end of thickness display range in cm.
        /// </summary>
        public double ProfileMinThickness
        {
            get { return profileMinThickness; }
            set
            {
                profileMinThickness = value;
                fireSettingsChanged();
            }
        }


        double profileMaxThickness;


        /// <summary>
        /// Upper end of thickness display range in cm.
        /// </summary>
        public double ProfileMaxThickness
        {
            get { return profileMaxThickness; }
            set
            {
                profileMaxThickness = value;
                fireSettingsChanged();
            }
        }


        /// <summary>
        /// Default scheme, kept when the file has no "schema" line or cannot be read.
        /// </summary>
        ColorScheme colorScheme = ColorScheme.Iron;

        /// <summary>
        /// The color scheme used for temperature display.
        /// </summary>
        public ColorScheme ColorScheme
        {
            get { return colorScheme; }
            set
            {
                colorScheme = value;
                fireSettingsChanged();
            }
        }


        bool unitsMetric;

        /// <summary>
        /// True, if metric units should be used.
        /// </summary>
        public bool UnitsMetric
        {
            get { return unitsMetric; }
            set
            {
                unitsMetric = value;
                fireSettingsChanged();
            }
        }

        /// <summary>
        /// Defaults of true apply only until Load finds the matching key in the file.
        /// </summary>
        bool timeFormat24h = true;

        /// <summary>
        /// True, if the time should be displayed in 24h format.
        /// False, if 12h format (am/pm) is used.
        /// </summary>
        public bool IsTimeFormat24h
        {
            get { return timeFormat24h; }
            set
            {
                timeFormat24h = value;
                fireSettingsChanged();
            }
        }

        bool dateFormatGerman = true;

        /// <summary>
        /// Returns true to use German date format (dd.MM.yyyy)
        /// otherwise the US format (MM/dd/yyyy) should be used instead.
        /// </summary>
        public bool IsDateFormatGerman
        {
            get { return dateFormatGerman; }
            set
            {
                dateFormatGerman = value;
                fireSettingsChanged();
            }
        }

        /// <summary>
        /// Generates a date format string that matches the users setting:
        /// Either German or English (US).
        /// </summary>
        public string DateFormatString
        {
            get
            {
                // Picks one of the two constants; for example, with dateFormatGerman false the
                // result is "MM/dd/yyyy".
                if (dateFormatGerman)
                    return DATE_FORMAT_STRING_GERMAN;
                else
                    return DATE_FORMAT_STRING_ENGLISH;
            }
        }

        bool badSpotfilterActive;

        /// <summary>
        /// True, if global bad spot filter is active.
        /// </summary>
        public bool IsBadSpotFilterActive
        {
            get { return badSpotfilterActive; }
            set
            {
                // Only a real change is reported, and it is flagged as requiring a reload of the
                // loaded project; assigning the current value does nothing.
                if (badSpotfilterActive != value)
                {
                    badSpotfilterActive = value;
                    fireSettingsChanged(true);
                }
            }
        }

        bool distanceHoveringActive;

        /// <summary>
        /// True, if hovering spots with noTemp flag are filtered out.
        /// </summary>
        public bool IsDistanceHoveringActive
        {
            get { return distanceHoveringActive; }
            set
            {
                // Only a real change is reported, and unlike the bad spot filter it does not
                // request a reload.
                if (distanceHoveringActive != value)
                {
                    distanceHoveringActive = value;
                    fireSettingsChanged();
                }
            }
        }

        bool interpolateProfile = true;

        /// <summary>
        /// True to interpolate profile.
        /// </summary>
        public bool IsProfileInterpolated
        {
            get { return interpolateProfile; }
            set
            {
                interpolateProfile = value;
                fireSettingsChanged();
            }
        }

        bool stationsVisible = true;

        public bool IsStationsVisible
        {
            get { return stationsVisible; }
            set
            {
                stationsVisible = value;
                fireSettingsChanged();
            }
        }

        bool profileDetailsVisible = true;

        public bool IsProfileDetailsVisible
        {
            get { return profileDetailsVisible; }
            set
            {
                profileDetailsVisible = value;
                fireSettingsChanged();
            }
        }

        bool profileDistanceVisible = true;

        public bool IsProfileDistanceVisible
        {
            get { return profileDistanceVisible; }
            set
            {
                profileDistanceVisible = value;
                fireSettingsChanged();
            }
        }

        bool profileGpsVisible = true;

        public bool IsProfileGpsVisible
        {
            get { return profileGpsVisible; }
            set
            {
                profileGpsVisible = value;
                fireSettingsChanged();
            }
        }


        bool profileStationVisible = true;

        public bool IsProfileStationVisible
        {
            get { return profileStationVisible; }
            set
            {
                profileStationVisible = value;
                fireSettingsChanged();
            }
        }


        bool toolTipVisible = true;


        public bool IsToolTipVisible
        {
            get { return toolTipVisible; }
            set
            {
                toolTipVisible = value;
                fireSettingsChanged();
            }
        }

        bool toolTipDistanceVisible = true;

        public bool IsToolTipDistanceVisible
        {
            get { return toolTipDistanceVisible; }
            set
            {
                toolTipDistanceVisible = value;
                fireSettingsChanged();
            }
        }

        bool toolTipGpsVisible = true;

        public bool IsToolTipGpsVisible
        {
            get { return toolTipGpsVisible; }
            set
            {
                toolTipGpsVisible = value;
                fireSettingsChanged();
            }
        }

        bool toolTipStationVisible = true;

        public bool IsToolTipStationVisible
        {
            get { return toolTipStationVisible; }
            set
            {
                toolTipStationVisible = value;
                fireSettingsChanged();
            }
        }

        bool toolTipTimeStampVisible = true;

        public bool IsToolTipTimeStampVisible
        {
            get { return toolTipTimeStampVisible; }
            set
            {
                toolTipTimeStampVisible = value;
                fireSettingsChanged();
            }
        }

        bool useGpsPostProcessing;

        /// <summary>
        /// True, if new profiles are filtered 
        /// </summary>
        public bool IsGpsPostProcessingUsed
        {
            get { return useGpsPostProcessing; }
            set
            {
                useGpsPostProcessing = value;
                // Requests a project reload on every assignment, because there is no equality
                // check here.
                fireSettingsChanged(true);
            }
        }


        bool isQualityAverageVisible;

        /// <summary>
        /// Specifies, whether the user wants to see average values for the quality at the end of the table
        /// </summary>
        public bool IsQualityAverageVisible
        {
            get { return isQualityAverageVisible; }
            set
            {
                isQualityAverageVisible = value;
                // Writes the file directly: no OnSettingsChanged event is raised, and the write
                // happens even while events are suspended.
                persist();
            }
        }

        /// <summary>
        /// A null value is written as an empty field, so after a reload this property holds ""
        /// rather than null.
        /// </summary>
        string lastUsedExport;

        /// <summary>
        /// Specifies, which export plugin was used last
        /// </summary>
        public string LastUsedExport
        {
            get { return lastUsedExport; }
            set
            {
                lastUsedExport = value;
                persist();
            }
        }


        string lastUsedFleetFetch;
        
        /// <summary>
        /// Specifies, which method was chosen for fetching data from the web last.
        /// </summary>
        public string LastUsedFleetFetch
        {
            get { return lastUsedFleetFetch; }
            set
            {
                lastUsedFleetFetch = value;
                persist();
            }
        }


        string lastUsedReportCreator;

        /// <summary>
        /// Specifies, which report creator was used last.
        /// </summary>
        public string LastUsedReportCreator
        {
            get { return lastUsedReportCreator; }
            set
            {
                lastUsedReportCreator = value;
                persist();
            }
        }


        /// <summary>
        /// Written and parsed with the current culture rather than persistingCulture.
        /// </summary>
        double lastUsedReportSegmentLength;

        /// <summary>
        /// Specifies the segment length the user was interested in during last report generation.
        /// </summary>
        public double LastUsedReportSegmentLength
        {
            get { return lastUsedReportSegmentLength; }
            set
            {
                lastUsedReportSegmentLength = value;
                persist();
            }
        }


        /// <summary>
        /// Written and parsed with persistingCulture; if it was never set, its default DateTime
        /// value is written.
        /// </summary>
        DateTime lastUsedMonthFetch;


        /// <summary>
        /// The month, the user had selected when he remotely fetched data the last time.
        /// </summary>
        public DateTime LastUsedMonthFetch
        {
            get { return lastUsedMonthFetch; }
            set
            {
                lastUsedMonthFetch = value;
                persist();
            }
        }


        /// <summary>
        /// Neither persist nor Load handles this value, so it starts at the enum default on each
        /// new instance.
        /// </summary>
        DataMode dataMode;

        /// <summary>
        /// The data mode currently used.
        /// </summary>
        public DataMode DataMode
        {
            get { return dataMode; }
            set
            {
                dataMode = value;
                // Changing the data mode notifies subscribers and rewrites the file, but the file
                // does not contain this value.
                fireSettingsChanged();
            }
        }
		
        const string DATE_FORMAT_STRING_GERMAN = "dd.MM.yyyy";
        const string DATE_FORMAT_STRING_ENGLISH = "MM/dd/yyyy";

        /// <summary>
        /// Filter-level keys are this prefix followed by the filter type, for example
        /// "filterlevel.X;3" for type "X" with level 3.
        /// </summary>
        const string FILTER_LEVEL_TAG = "filterlevel.";

        /// <summary>
        /// Creates a new instance of the <see cref="ApplicationSettings"/> class.
        /// </summary>
        /// <param name="filePath">The path to the settings file.</param>
		public ApplicationSettings(string filePath = null)
		{
			// The constructor does not read the file; Load must be called separately.
			this.filePath = filePath;
		}

		/// <summary>
		/// Suspends the event mechanism, so that several changes are reported at once by using <see cref="ResumeEvents"/>.
		/// </summary>
		public void SuspendEvents()
		{
			// Calls do not nest: a single ResumeEvents ends any number of earlier SuspendEvents
			// calls.
			eventsSuspended = true;
		}

		/// <summary>
		/// Reactivates the event mechanism and notifies all subscribers, if there were changes.
		/// </summary>
		public void ResumeEvents()
		{
			// The flag must be cleared before firing; otherwise fireSettingsChanged would only
			// mark the change as pending again, and no event would be raised.
			eventsSuspended = false;
			// If nothing changed during the suspension, the file is not written and no event is
			// raised.
			if (eventsPending) fireSettingsChanged();
		}


        /// <summary>
        /// Informs application that settings have changed.
        /// </summary>
        /// <param name="projectReloadRequired">Pass true, if changes affect loaded project as well and must thus be reloaded</param>
        void fireSettingsChanged(bool projectReloadRequired = false)
        {
            // Example: while events are suspended, IsBadSpotFilterActive is toggled (reload) and
            // then ColorScheme is set (no reload); the single event raised on resume still reports
            // a required reload.
            if (projectReloadRequired)
            {
                pendingEventReloadRequired = true;
            }
            if (eventsSuspended) // Manually triggering the events ist suspended by the user...
            {
                eventsPending = true;
            }
            else // Default: Immediately inform subscribers and persist changes.
            {
                // The file is written before subscribers are notified; a failed write is only
                // logged, so the event is raised anyway.
                persist();

                if (OnSettingsChanged != null)
                {
                    OnSettingsChanged(this, new SettingsChangedEventArgs(pendingEventReloadRequired));
                }
                // Both flags are reset only after the event, so the arguments just sent carry any
                // reload request that was collected while events were suspended.
                eventsPending = false;
                pendingEventReloadRequired = false;
            }
        }

        #region LoadAndSave
        /// <summary>
        /// Loads the settings from the specified file.
        /// </summary>
        /// <remarks>Corrupted values are automatically restored to their defaults.</remarks>
        public void Load()
        {
            // Without a path, every field keeps its default.
            if (filePath == null) return;

            try
            {
                using (StreamReader reader = new StreamReader(filePath))
                {
                    while (!reader.EndOfStream)
                    {
                        // Example: "tmin;12,5" splits into ["tmin", "12,5"]. A line with no ';'
                        // throws at parts[1]; the catch below then stops reading the rest of the
                        // file.
                        string[] parts = reader.ReadLine().Split(';');
                        string valueString = parts[1];
                        if (parts[0].StartsWith(FILTER_LEVEL_TAG))
                        {
                            // Removes the prefix to get the filter type, so "filterlevel.X;3"
                            // stores level 3 under key "X".
                            string filterType = parts[0].Substring(FILTER_LEVEL_TAG.Length);
                            // Parsed with the current culture; a non-integer value throws and ends
                            // the load.
                            int value = int.Parse(valueString);
                            filterLevels[filterType] = value;
                        }
                        else
                        {
                            // Keys that are not listed here are skipped. Fields are assigned
                            // directly, so loading never raises OnSettingsChanged or rewrites the
                            // file.
                            switch (parts[0])
                            {
                                case "tmin":
                                    // With the German culture, "12,5" parses to 12.5, which
                                    // matches the way persist writes it.
                                    profileMinTemperature = double.Parse(valueString, persistingCulture);
                                    break;

                                case "tmax":
                                    profileMaxTemperature = double.Parse(valueString, persistingCulture);
                                    break;

                                case "dmin":
                                    profileMinThickness = double.Parse(valueString, persistingCulture);
                                    break;

                                case "dmax":
                                    profileMaxThickness = double.Parse(valueString, persistingCulture);
                                    break;

                                case "schema":
                                    // Reads the name that persist writes from colorScheme.Name.
                                    colorScheme = ColorScheme.Parse(valueString);
                                    break;

                                case "metric":
                                    // bool.Parse accepts the "True"/"False" text that persist
                                    // writes, in any letter case.
                                    unitsMetric = bool.Parse(valueString);
                                    break;

                                case "time24h":
                                    timeFormat24h = bool.Parse(valueString);
                                    break;

                                case "dateGerman":
                                    dateFormatGerman = bool.Parse(valueString);
                                    break;

                                case "badSpotFilter":
                                    badSpotfilterActive = bool.Parse(valueString);
                                    break;

                                case "distanceHovering":
                                    distanceHoveringActive = bool.Parse(valueString);
                                    break;

                                case "gpsPostProcessing":
                                    useGpsPostProcessing = bool.Parse(valueString);
                                    break;

                                case "qualityAverageVisible":
                                    isQualityAverageVisible = bool.Parse(valueString);
                                    break;

                                case "lastUsedExport":
                                    // Strings are taken as written, with no parsing, so they
                                    // cannot fail here.
                                    lastUsedExport = valueString;
                                    break;

                                case "lastUsedFleet":
                                    lastUsedFleetFetch = valueString;
                                    break;

                                case "lastUsedReportCreator":
                                    lastUsedReportCreator = valueString;
                                    break;

                                case "lastUsedReportSegmentLength":
                                    // Uses the current culture, which is also how persist writes
                                    // this value.
                                    lastUsedReportSegmentLength = double.Parse(valueString);
                                    break;

                                case "lastUsedMonthFetch":
                                    // Parsed with the same German culture that persist uses to
                                    // write it.
                                    lastUsedMonthFetch = DateTime.Parse(valueString, persistingCulture);
                                    break;

                                case "interpolate":
                                    interpolateProfile = bool.Parse(valueString);
                                    break;

                                case "showStations":
                                    stationsVisible = bool.Parse(valueString);
                                    break;

                                case "profileDetailsVisible":
                                    profileDetailsVisible = bool.Parse(valueString);
                                    break;

                                case "profileDistanceVisible":
                                    profileDistanceVisible = bool.Parse(valueString);
                                    break;

                                case "profileGpsVisible":
                                    profileGpsVisible = bool.Parse(valueString);
                                    break;

                                case "profileStationVisible":
                                    profileStationVisible = bool.Parse(valueString);
                                    break;

                                case "profile.tooltip.visible":
                                    toolTipVisible = bool.Parse(valueString);
                                    break;

                                case "profile.tooltip.distance":
                                    toolTipDistanceVisible = bool.Parse(valueString);
                                    break;

                                case "profile.tooltip.gps":
                                    toolTipGpsVisible = bool.Parse(valueString);
                                    break;

                                case "profile.tooltip.station":
                                    toolTipStationVisible = bool.Parse(valueString);
                                    break;

                                case "profile.tooltip.time":
                                    toolTipTimeStampVisible = bool.Parse(valueString);
                                    break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure ends the load. Fields read before the failing line keep their new
                // values, and all later fields keep their previous values.
                logger.Error(ex, "Could not load application settings");
            }
        }

        /// <summary>
        /// Saves the settings to the specified file.
        /// </summary>
        void persist()
        {
            // Without a path, changes are kept only in memory.
            if (filePath == null)
                return;

            try
            {
                // append is false, so every call rewrites the whole file from the current field
                // values.
                using (StreamWriter writer = new StreamWriter(filePath, false))
                {
                    // string.Format with persistingCulture produces a decimal comma, for example
                    // 12.5 becomes "12,5", which is what Load expects.
                    writer.WriteLine(string.Format(persistingCulture, "{0};{1}", "tmin", profileMinTemperature));
                    writer.WriteLine(string.Format(persistingCulture, "{0};{1}", "tmax", profileMaxTemperature));

                    writer.WriteLine(string.Format(persistingCulture, "{0};{1}", "dmin", profileMinThickness));
                    writer.WriteLine(string.Format(persistingCulture, "{0};{1}", "dmax", profileMaxThickness));

                    // These overloads format with the writer's culture; for booleans and strings
                    // this makes no difference, and booleans are written as True/False.
                    writer.WriteLine("{0};{1}", "schema", colorScheme.Name);
                    writer.WriteLine("{0};{1}", "metric", unitsMetric);
                    writer.WriteLine("{0};{1}", "time24h", timeFormat24h);
                    writer.WriteLine("{0};{1}", "dateGerman", dateFormatGerman);
                    writer.WriteLine("{0};{1}", "badSpotFilter", badSpotfilterActive);
                    writer.WriteLine("{0};{1}", "distanceHovering", distanceHoveringActive);
                    writer.WriteLine("{0};{1}", "interpolate", interpolateProfile);
                    writer.WriteLine("{0};{1}", "showStations", stationsVisible);
                    writer.WriteLine("{0};{1}", "gpsPostProcessing", useGpsPostProcessing);
                    writer.WriteLine("{0};{1}", "qualityAverageVisible", isQualityAverageVisible);
                    writer.WriteLine("{0};{1}", "lastUsedExport", lastUsedExport);
                    writer.WriteLine("{0};{1}", "lastUsedReportCreator", lastUsedReportCreator);
                    writer.WriteLine("{0};{1}", "lastUsedReportSegmentLength", lastUsedReportSegmentLength);
                    writer.WriteLine("{0};{1}", "lastUsedFleet", lastUsedFleetFetch);
                    // Formatted with persistingCulture so that Load can parse it with the same
                    // culture.
                    writer.WriteLine(string.Format(persistingCulture, "{0};{1}", "lastUsedMonthFetch", lastUsedMonthFetch));

                    writer.WriteLine("{0};{1}", "profileDetailsVisible", profileDetailsVisible);
                    writer.WriteLine("{0};{1}", "profileDistanceVisible", profileDistanceVisible);
                    writer.WriteLine("{0};{1}", "profileGpsVisible", profileGpsVisible);
                    writer.WriteLine("{0};{1}", "profileStationVisible", profileStationVisible);

                    writer.WriteLine("{0};{1}", "profile.tooltip.visible", toolTipVisible);
                    writer.WriteLine("{0};{1}", "profile.tooltip.distance", toolTipDistanceVisible);
                    writer.WriteLine("{0};{1}", "profile.tooltip.gps", toolTipGpsVisible);
                    writer.WriteLine("{0};{1}", "profile.tooltip.station", toolTipStationVisible);
                    writer.WriteLine("{0};{1}", "profile.tooltip.time", toolTipTimeStampVisible);

                    // Filter levels come last; their order does not matter because Load stores
                    // each line by its key.
                    foreach (KeyValuePair<string, int> pair in filterLevels)
                    {
                        writer.WriteLine("{0}{1};{2}", FILTER_LEVEL_TAG, pair.Key, pair.Value);
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed after logging, so fireSettingsChanged still goes on
                // to raise its event.
                logger.Error(ex, "Could not save application settings");
            }
        }
        
        #endregion
        #region Filter Levels
        /// <summary>
        /// Sets the filter level of a filter of given type.
        /// </summary>
        /// <param name="type">The filter type.</param>
        /// <param name="value">The filter level.</param>
        public void SetFilterLevel(string type, int value)
        {
            // Replaces any earlier level for the type and writes the file at once, without raising
            // OnSettingsChanged.
            filterLevels[type] = value;
            persist();
        }

        /// <summary>
        /// Gets the filter level of a filter of given type.
        /// </summary>
        /// <param name="type">The filter type.</param>
        /// <returns>The filter level.</returns>
        public int GetFilterLevel(string type)
        {
            // A type that is not present gives 0; for example, GetFilterLevel("X") before any
            // SetFilterLevel("X", ...) returns 0. A null type throws from the dictionary.
            if (filterLevels.ContainsKey(type))
                return filterLevels[type];
            return 0;
        }
	#endregion
	}
}
