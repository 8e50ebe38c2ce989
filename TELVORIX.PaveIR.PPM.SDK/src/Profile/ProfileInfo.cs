using System;
using System.Linq;
using System.Configuration;
using System.Linq.Expressions;
using System.Collections.Generic;


namespace TELVORIX.PaveIR.PPM.SDK.Profile
{
  /// <summary>
  /// Zusammenstellung der Informationen, die ein Profil beschreiben
  /// </summary>
  /// <remarks>
  /// Hauptbestandteil der Datenstruktur bilden ein Startwert und ein Längenwert,
  /// welche den Bereich der Entfernung an den IR-Messdaten einteilt.
  /// 
  /// Ferner stellt die Klasse die Funktionen bereit, welche aus den allgemeinen
  /// IR-Messdaten die Ausschnitte extrahieren, die zur Darstellung des Profils
  /// benötigt werden.
  /// </remarks>
	[System.Diagnostics.DebuggerDisplay("Start = {_StartLocation}, Length = {_ProfileLength}")]
  public class ProfileInfo : IProfileInfo, ICloneable
  {
    // ========================================================
    public delegate System.Collections.Generic.List<Tuple<double, double>> OnGetSPoIsGPSProfiledAndVisibleDelegate();
    /// <summary>
    /// Optional hook that supplies the list of GPS-profiled visible points; when it is unset,
    /// GetSPoIsGPSProfiledAndVisible returns null instead of an empty list.
    /// </summary>
    public static OnGetSPoIsGPSProfiledAndVisibleDelegate s_OnGetSPoIsGPSProfiledAndVisibleDelegate = null;

    // ========================================================
    // member variables
    private Double _StartLocation;    // starting offset
    private Double _ProfileLength;     // total horizontal distance of the profile
		/// <summary>
		/// A negative value means the configured minimum has not been read yet; the getter fills it
		/// on first access.
		/// </summary>
		private static double minimumProfileLength = -1;


    private int _DataIndexStart;      // index of first element into data
    private int _DataIndexCount;      // number of elements starting at _DataIndexStart
    private ILogfile _Logfile;        // underlying data source       
    private double _newDistance; // distance between the first and last ProfileSample
    #region Properties


    /// <summary>
    /// Minimale Länge des Profils
    /// </summary>
		public static double MinimumProfileLength
		{
			get 
			{
				// The setting is read once and cached, so later changes to the application
				// configuration are not picked up.
				if (minimumProfileLength < 0)
				{
					minimumProfileLength = 3;
					// A missing or malformed "MinLogDistanceOnDisplay" keeps the default of 3 set
					// above.
					double configuredLength;
					if (double.TryParse(ConfigurationManager.AppSettings["MinLogDistanceOnDisplay"], out configuredLength))
						minimumProfileLength = configuredLength;
				}

				return minimumProfileLength;
			}
		}

    /// <summary>
    /// Gets the zoom factor (normalized to 1).
    /// </summary>
    /// <value>The zoom factor (normalized to 1).</value>
    public Double ZoomFactor
    {
      get
      {
        // Visible length divided by total logged length, e.g. 50 of 200 gives 0.25. With no
        // logfile, or no rows, the divisor is 0 and the result is infinity or NaN.
        return (this._ProfileLength / this.LogfileMeasuringDistance);
      }
    }  // public Double ZoomFactor



    /// <summary>
    /// Länge des Profils
    /// </summary>
    public Double NewDistance
    {
      get 
      {
        return _newDistance;
      }
    }


    /// <summary>
    /// Gets/Sets the start offset of the profile
    /// </summary>
    /// <value>The start offset of the profile</value>
    public Double StartLocation
    {
      get
      {
        return (this._StartLocation);
      }

      set
      {
        this._StartLocation = value;
      }
    }  // public Double StartLocation
		

    /// <summary>
    /// Gets/Sets the horizontal distance of the profile
    /// </summary>
    /// <value>LengthVector</value>
    /// <remarks>
    /// The end offset of the profile is StartLocation + ProfileLength. It must not be greater then
    /// LogfileMeasuringDistance.
    /// </remarks>
    public Double ProfileLength
    {
      get
      {
        return this._ProfileLength;
      }

      set
      {
        this._ProfileLength = value;
      }
    }  // public Double ProfileLength



    /// <summary>
    /// Gets an index to access the IR-Data of the logfile
    /// </summary>
    /// <value>The index to access the IR-Data of the logfile</value>
    public Int32 DataIndexStart
    {
      get
      {
        return _DataIndexStart;
      }
    }  // public Int32 DataIndexStart



    /// <summary>
    /// Gets the number of elements which are measured within this profile
    /// </summary>
    /// <value>The  number of elements which are measured within this profile</value>
    public Int32 DataIndexCount
    {
      get
      {
        return this._DataIndexCount;
      }
    }  // public Int32 DataIndexCount

    /// <summary>
    /// Gets the horizontal distance measured by the logfile.
    /// </summary>
    /// <value>The horizontal distance measured by the logfile.</value>
    public Double LogfileMeasuringDistance
    {
      get
      {
        if (_Logfile == null)
          return (0);

        List<ISampleRow> Data = ((ILogfileData)this._Logfile).Data;
        if ((Data == null) || (Data.Count == 0))
          return (0);

        // The span from the first row to the last, so it only comes out positive while rows are
        // stored in ascending distance.
        return (Data[Data.Count - 1].Distance - Data[0].Distance);
      }
    }  // public Double LogfileMeasuringDistance


    /// <summary>
    /// Gets/Sets the logfile which is under control of this Profile view.
    /// </summary>
    /// <value>The logfile which is under control of this Profile view.</value>
    public ILogfile Logfile
    {
      get
      {
        return this._Logfile;
      }

      set
      {
        this._Logfile = value;
      }
    }  // public Profile.ILogfile Logfile


    #endregion Properties

    #region Public methods


    /// <summary>
    /// Erstelle eine Probe zu einem vordefinierter Punkt
    /// </summary>
    /// <param name="locationFactorX">Position in Fahrtrichtung</param>
    /// <param name="locationFactorY">Position quer zur Fahrtrichtung</param>
    /// <returns></returns>
    public ISampleSpot GetSampleSpot(Double locationFactorX, Double locationFactorY)
    {
      ISampleRow sampleRow = GetSampleRow(locationFactorX);
      // locationFactorY is scaled by the sensor count, e.g. 0.5 with 32 sensors gives spot 16. A
      // factor of 1.0 yields an index one past the last sensor and is caught by the next check.
      int index = (int) (locationFactorY * ((ILogfileV4) Logfile).NumberOfSensors);
      if(index >= sampleRow.Spots.Length) return null;
      return sampleRow.Spots[index];
    }  // public ISampleSpot GetSampleSpot(locationFactorX, locationFactorY)



    /// <summary>
    /// Gets a single ProfileSample from entire logfile
    /// </summary>
    /// <param name="locationFactor">The location factor.</param>
    /// <returns>The ProfileSample at the given location</returns>
    /// <remarks>
    /// <para>
    /// The parameter <i>locationFactor</i> specifies the relative position of a sampling
    /// element relative to the start location and the profile length.
    /// <code>
    /// 0.0 &lt;= locationFactor &lt;= 1.0
    /// </code>
    /// </para>
    /// </remarks>
    public ISampleRow GetSampleRow(Double locationFactor)
    {
      // GetProfileSampleRows returns null when the indices are out of range, and the List
      // constructor throws on null.
      var rows = new List<ISampleRow>(GetProfileSampleRows());
      // The factor is clamped to 0..1 so that x stays within the first and last visible row.
      locationFactor = Math.Min(1.0, Math.Max(0.0, locationFactor));
      
      var dx = rows.Last().Distance - rows.First().Distance;
      var x = rows.First().Distance + locationFactor * dx;

      // Scanning from the end returns the last row lying strictly before x, so a factor of 0 never
      // matches and falls through to the index lookup below.
      foreach(ISampleRow row in rows.AsEnumerable().Reverse())
      {
        if(row.Distance < x) 
        return row;
      }

      // rows holds only the visible slice, so the index is relative to its first row and the
      // bounds checks below clamp it to the slice.
      var index = (int)(_DataIndexCount * locationFactor);
      if (index >= rows.Count)
      {
        return rows.Last();
      }
      if (index < 0)
      {
        return rows.First();
      }

      return rows[index];
    }  // public ISampleRow GetSampleRow(Double locationFactor)



    /// <summary>
    /// Get all data of the current profile
    /// </summary>
    /// <returns>An array of ProfileSample</returns>
    public ISampleRow[] GetProfileSampleRows()
    {
      var logfileData = this._Logfile as ILogfileData;
      // The last valid start plus count must stay below Data.Count, so the final logfile row can
      // never be part of a profile.
      if ((logfileData == null) || (logfileData.Data == null) || (_DataIndexCount < 1) || (_DataIndexStart < 0)
        || (_DataIndexStart >= logfileData.Data.Count) || (_DataIndexStart + _DataIndexCount >= logfileData.Data.Count))
        return null;

      var rows = new ISampleRow[_DataIndexCount];
      logfileData.Data.CopyTo(_DataIndexStart, rows, 0, _DataIndexCount);
      return rows;
    }  // public ISampleRow[] GetProfileSampleRows()



    /// <summary>
    /// Get the weather data of the current profile
    /// </summary>
    /// <returns>An array of WeatherData</returns>
    public SerTypes.WeatherData[] GetProfileWeatherData()
    {
			List<SerTypes.WeatherData> DataList = new List<SerTypes.WeatherData>();

			//.........................................................
			ILogfileV6 LogfileV6 = this._Logfile as ILogfileV6;

			if(LogfileV6 != null)
			{
        // Profile bounds are in metres, while snapshot distances are compared in centimetres;
        // casting truncates, e.g. 12.345 m becomes 1234 cm.
        int startLocationCM = (int) (_StartLocation * 100);
        int endLocationCM = (int)((_StartLocation + _ProfileLength) * 100);

				var WeatherData = 
          from item in LogfileV6.WeatherSnapshots
          where item.Distance >= startLocationCM &&
                item.Distance <  endLocationCM
				  orderby item.Distance
				  select item;

        var list = WeatherData.ToList();
        // Copies of the first and last snapshots are pinned to the exact window edges, so a plot
        // spans the full section. An empty window returns an empty array with no edge entries.
        if(list.Count > 0)
        {
          var weatherData = (SerTypes.WeatherData) list[0].Clone();
          weatherData.Distance = startLocationCM;
          var weatherDataEnd = (SerTypes.WeatherData)list[list.Count-1].Clone();
          weatherDataEnd.Distance = endLocationCM;
          list.Insert(0, weatherData);
          list.Add(weatherDataEnd);
        }

				return list.ToArray();
			}

			return DataList.ToArray();
    }  // public SerTypes.WeatherData[] GetProfileWeatherData()



    /// <summary>
    /// Get all singleIRSpot of the current profile
    /// </summary>
    /// <returns>An array of SingleIRSpot</returns>
    public Dictionary<byte, List<SerTypes.SingleIRSpot>> GetProfileSingleIRSpots()
    {
      //.........................................................
      var logfileV6 = this._Logfile as ILogfileV6;
      if(logfileV6 != null)
      {
        // Same conversion from metres to centimetres as for the weather data, with the window
        // half-open, start included and end excluded.
        int startLocationCM = (int)(_StartLocation * 100);
        int endLocationCM = (int)((_StartLocation + _ProfileLength) * 100);

        var result = from item in logfileV6.SingleIRSpots.Select((x,i) => new { Index = i, SingleIRSpot = x } )
                     where item.SingleIRSpot.Distance >= startLocationCM &&
                           item.SingleIRSpot.Distance <  endLocationCM
                     group item by item.SingleIRSpot.SensorID
                     into t
                     select t.Select(x=>x.SingleIRSpot).ToList();

        // Grouping never produces an empty group, so y[0] always exists and every sensor appears
        // exactly once as a key.
        var resultDict = result.ToDictionary( y => y[0].SensorID, y => y);

        foreach(var sensorID in resultDict.Keys)
        {
          // The lists are modified but the dictionary's key collection is not, so enumerating the
          // keys here does not throw.
          if(resultDict[sensorID].Count == 0) continue;
          
          // Each sensor list gets edge copies at the start and end centimetres, so its line
          // reaches both borders of the section.
          var singleIRSpotStart = (SerTypes.SingleIRSpot) resultDict[sensorID][0].Clone();
          singleIRSpotStart.Distance = startLocationCM;
          var singleIRSpotEnd = (SerTypes.SingleIRSpot)resultDict[sensorID][resultDict[sensorID].Count-1].Clone();
          singleIRSpotEnd.Distance = endLocationCM;
          resultDict[sensorID].Insert(0,singleIRSpotStart);
          resultDict[sensorID].Add(singleIRSpotEnd);
        }

        return resultDict;
      }
      else
      {
        // Logfiles that do not implement ILogfileV6 give null here, whereas the weather data
        // method gives an empty array.
        return null;
      }
    }

    public List<Tuple<double, double>> GetSPoIsGPSProfiledAndVisible()
    {
      if(s_OnGetSPoIsGPSProfiledAndVisibleDelegate == null)
      {
        return null;
      }

      return s_OnGetSPoIsGPSProfiledAndVisibleDelegate();
    }


    /// <summary>
    /// Sicherstellen, dass dher ProfileInfo gültige Werte enthält
    /// </summary>
    /// <param name="ignoreMinimumProfileLength">false wenn die Minimumlänge berücksichtigt werden soll</param>
    /// <remarks>
    /// Die Methode analysiert die verschiedenen Bestandteile des ProfileInfo und
    /// stellt sicher, dass diese im Verhältnis zueinander gültig sind.
		/// Das Test betrifft die Längenangaben und das Vorhandensein der
		/// Log-Datei on für die Prüfung der relativen Angaben.
    /// </remarks>
    public void Validate(bool ignoreMinimumProfileLength = false)
    {
      ProfileManager.Logger.Trace(" Validating ProfileInfo.");
			ProfileManager.Logger.Trace("  Old profile start = {0}, Old profile length = {1}.", _StartLocation, _ProfileLength);

			// Order matters: the length is clamped first, because the start bound below depends on
			// the final length.
			_ProfileLength = Math.Min(
        this.LogfileMeasuringDistance,
        _ProfileLength);

			if (ignoreMinimumProfileLength == false)
			{
				// The minimum is applied after the logfile cap, so it can make the profile longer
				// than the logged distance.
				_ProfileLength = Math.Max(
				  MinimumProfileLength,
				  _ProfileLength);
			}

      // The start is pulled back so that start plus length does not go past the last row, then
      // raised to at least the first row. If the length exceeds the logged distance, the lower
      // bound wins.
      this._StartLocation =
              Math.Min(
                ((ILogfileData)this._Logfile).Data[0].Distance + this.LogfileMeasuringDistance - _ProfileLength
                , _StartLocation);

      this._StartLocation =
        Math.Max(
          ((ILogfileData)this._Logfile).Data[0].Distance,
          this._StartLocation);

      ProfileManager.Logger.Trace("  New profile start = {0}, New profile length = {1}.", _StartLocation, _ProfileLength);

      // A null logfile or empty Data throws here and in the bound computations above; Validate
      // assumes loaded data.
      var data = ((ILogfileData)this._Logfile).Data;

      // The first row at or beyond the start location is found by a linear scan that relies on
      // ascending distances.
      this._DataIndexStart = 0;
      while (data[_DataIndexStart].Distance < _StartLocation)
      {
        _DataIndexStart++;
      }

      this._DataIndexCount = 1;
      // Counting stops before the last logfile row, which keeps start plus count below Data.Count,
      // as GetProfileSampleRows requires.
      while ((this._DataIndexStart + this._DataIndexCount < (data.Count - 1))
        && (data[this._DataIndexStart + this._DataIndexCount].Distance < this._StartLocation + this._ProfileLength))
      {
        this._DataIndexCount++;
      }
    }  // public void Validate()

    /// <summary>
    /// Determines whether the specified object is equal to the current object.
    /// </summary>
    /// <param name="obj">The object to compare with the current object. </param>
    /// <returns>
    /// true if the specified object  is equal to the current object; otherwise, false.
    /// </returns>
    public override bool Equals(Object obj)
    {
      if (obj == null)
        return (false);

      var pi = obj as ProfileInfo;
      if (pi == null)
        return (false);

      // The logfile is compared by reference, and the data indices are ignored because they are
      // derived by Validate.
      return (this._StartLocation == pi._StartLocation) && (this._ProfileLength == pi._ProfileLength) && (this._Logfile == pi._Logfile);
    }  // public override bool Equals(Object obj)



    /// <summary>
    /// Serves as a hash function for a particular type. 
    /// GetHashCode is suitable for use in hashing algorithms and data structures like a hash table.
    /// </summary>
    /// <returns></returns>
    /// <seealso cref="Object.GetHashCode"/>
    public override int GetHashCode()
    {
      // GetHashCode returns the reference hash, so two instances that are equal under Equals
      // usually get different hash codes and do not match as keys in hashed collections.
      return base.GetHashCode();
    } // public override int GetHashCode()

    #endregion Public methods


    #region Implementation of ICloneable

    /// <summary>
    /// Creates a new object that is a copy of the current instance.
    /// </summary>
    /// <returns>
    /// A new object that is a copy of this instance.
    /// </returns>
    public Object Clone()
    {
      // The copy shares the same logfile instance but does not carry over _newDistance.
      var result = new ProfileInfo()
      {
        _Logfile         = this._Logfile,
        _DataIndexCount  = this._DataIndexCount,
        _DataIndexStart  = this._DataIndexStart,
        _ProfileLength   = this._ProfileLength,
        _StartLocation   = this._StartLocation,
      };
      
      return (result);
    }  // public Object Clone()
    
    #endregion Implementation of ICloneable
  }  // public class ProfileInfo
}  // namespace TELVORIX.PaveIR.PPM.SDK.Profile
