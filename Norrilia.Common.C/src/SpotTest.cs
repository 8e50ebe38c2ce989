using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using LORDATIX;
using LORDATIX.Collections;
using LORDATIX.Properties;
using LORDATIX.Units;
using Norrilia.Readers;

namespace Norrilia.Common
{
  using TaggedDataStorage = LORDATIX.Properties.TaggedDataStorage;
  /// <summary>
  /// An instance of a spot test
  /// </summary>
  public sealed class SpotTest : IKey<string>, ITypedNotifyPropertyChanged<SpotTest>
  {
    #region Event handling

    /// <summary>
    /// The property changed event. This is raised whenever a property value changes.
    /// </summary>
    public event GenericEventHandler<SpotTest, PropertyChangedEventArgs> PropertyChanged;

    #endregion

    #region Property definitions

    /// <summary>
    /// These IDs are written to the file as column headers and matched on read, so changing any
    /// value breaks loading of files already saved.
    /// </summary>
    private static class PropertyID
    {
      internal const int PointTestValue = 21;
      internal const int PointTestUnit = 22;
      internal const int PointTestDateTime = 25;
      internal const int PointTestLatitude = 26;
      internal const int PointTestLongitude = 27;
      internal const int PointTestType = 28;
      internal const int PointTestKey = 29;
      internal const int Name = 30;
      internal const int PassNumber = 31;
      internal const int AlignmentFileKey = 32;
      internal const int AlignmentKey = 33;
      internal const int AlignmentLineKey = 34;
      internal const int StationFileKey = 35;
      internal const int StationAlignmentKey = 36;
      internal const int StationRegionKey = 37;
      internal const int Station = 38;
      internal const int StationOffset = 39;
      internal const int FilterGroupKey = 40;
      internal const int TestGroupKey = 42;
      internal const int TestTypeKey = 43;
      internal const int StatusKey = 44;
    }

    #endregion

    #region Private constants

    /// <summary>
    /// These numbers are the legacy test type values as stored in older files, so existing members
    /// must keep their values for TranslateTestType to map old files correctly.
    /// </summary>
    private enum LegacyTestTypeID
    {
      Unknown = 0,
      Deflection = 1,
      LayerModuli = 2,
      DPI = 3,
      CBR = 4,
      Density = 5,
      MoistureContent = 6,
      RelativeMoistureContent = 7,
      DensityNuclearGauge = 8,
      DensityCores = 9,
      DensitySandCone = 10,
      MoistureContentOvenDry = 11,
      MoistureContentNuclearGauge = 12,
      MoistureContentSpeedy = 13,
      TemperatureSurface = 14,
    }

    #endregion

    #region Public Interface

    /// <summary>
    /// Gets the key.
    /// </summary>
    public string Key { get { return KeyStorage.GetValue(); } }

    /// <summary>
    /// Gets the test value. .
    /// </summary>
    public TGSingle Value { get; }

    /// <summary>
    /// Gets the Y. .
    /// </summary>
    public TGDouble Y { get; }

    /// <summary>
    /// Gets the X. .
    /// </summary>
    public TGDouble X { get; }

    /// <summary>
    /// Gets the Timestamp. .
    /// </summary>
    public TGDateTime Timestamp { get; }

    /// <summary>
    /// Gets the key. .
    /// </summary>
    public TGString KeyStorage { get; }

    /// <summary>
    /// Gets the pass number. .
    /// </summary>
    public TGInt32 PassNumber { get; }

    /// <summary>
    /// Gets the test name. .
    /// </summary>
    public TGString Name { get; }

    /// <summary>
    /// Gets the filter group key.
    /// </summary>
    public TGString FilterGroupKey { get; }

    /// <summary>
    /// Gets the test group key.
    /// </summary>
    public TGString TestGroupKey { get; }

    /// <summary>
    /// Gets the test type key.
    /// </summary>
    public TGString TestTypeKey { get; }

    /// <summary>
    /// Gets the status key.
    /// </summary>
    public TGString StatusKey { get; }

    /// <summary>
    /// Gets the alignment file key. This is the filename, without file extension, not the unique alignment file key.
    /// </summary>
    public TGString AlignmentFileKey { get; }

    /// <summary>
    /// Gets the alignment key.
    /// </summary>
    public TGString AlignmentKey { get; }

    /// <summary>
    /// Gets the alignment line key.
    /// </summary>
    public TGString AlignmentLineKey { get; }

    /// <summary>
    /// Gets the station file key.
    /// </summary>
    public TGString StationFileKey { get; }

    /// <summary>
    /// Gets the station alignment key.
    /// </summary>
    public TGString StationAlignmentKey { get; }

    /// <summary>
    /// Gets the station region key.
    /// </summary>
    public TGString StationRegionKey { get; }

    /// <summary>
    /// Gets the station.
    /// </summary>
    public TGSingle Station { get; }

    /// <summary>
    /// Gets the offset from the station centerline.
    /// </summary>
    public TGSingle StationOffset { get; }

    #endregion

    #region Constructors / Destructor

    /// <summary>
    /// Initializes a new instance of the <see cref="SpotTest"/> class.
    /// </summary>
    public SpotTest()
    {
      //Create the properties
      Value = new TGSingle(PropertyID.PointTestValue, nameof(Value));
      KeyStorage = new TGString(PropertyID.PointTestKey, nameof(KeyStorage));
      Timestamp = new TGDateTime(PropertyID.PointTestDateTime, nameof(Timestamp));
      Y = new TGDouble(PropertyID.PointTestLatitude, nameof(Y));
      X = new TGDouble(PropertyID.PointTestLongitude, nameof(X));
      Name = new TGString(PropertyID.Name, nameof(Name));
      PassNumber = new TGInt32(PropertyID.PassNumber, nameof(PassNumber));
      FilterGroupKey = new TGString(PropertyID.FilterGroupKey, nameof(FilterGroupKey));
      TestGroupKey = new TGString(PropertyID.TestGroupKey, nameof(TestGroupKey));
      TestTypeKey = new TGString(PropertyID.TestTypeKey, nameof(TestTypeKey));
      StatusKey = new TGString(PropertyID.StatusKey, nameof(StatusKey));
      AlignmentFileKey = new TGString(PropertyID.AlignmentFileKey, nameof(AlignmentFileKey));
      AlignmentKey = new TGString(PropertyID.AlignmentKey, nameof(AlignmentKey));
      AlignmentLineKey = new TGString(PropertyID.AlignmentLineKey, nameof(AlignmentLineKey));
      StationFileKey = new TGString(PropertyID.StationFileKey, nameof(StationFileKey));
      StationAlignmentKey = new TGString(PropertyID.StationAlignmentKey, nameof(StationAlignmentKey));
      StationRegionKey = new TGString(PropertyID.StationRegionKey, nameof(StationRegionKey));
      Station = new TGSingle(PropertyID.Station, nameof(Station));
      StationOffset = new TGSingle(PropertyID.StationOffset, nameof(StationOffset));

      // A new test gets a fresh key and the current local time; a read from a file replaces both
      // when those columns are present.
      KeyStorage.SetValue(ReaderUtils.CreateKey());
      Timestamp.SetValue(DateTime.Now);
      // Positions, station and offset start in meters.
      X.NumericInfo.InitializeUnits(eUnit.Meter);
      Y.NumericInfo.InitializeUnits(eUnit.Meter);
      Station.NumericInfo.InitializeUnits(eUnit.Meter);
      StationOffset.NumericInfo.InitializeUnits(eUnit.Meter);

      // Each property's change is forwarded as this test's PropertyChanged event.
      Value.PropertyChanged += OnPropertyChanged;
      KeyStorage.PropertyChanged += OnPropertyChanged;
      Timestamp.PropertyChanged += OnPropertyChanged;
      Y.PropertyChanged += OnPropertyChanged;
      X.PropertyChanged += OnPropertyChanged;
      Name.PropertyChanged += OnPropertyChanged;
      PassNumber.PropertyChanged += OnPropertyChanged;
      FilterGroupKey.PropertyChanged += OnPropertyChanged;
      TestGroupKey.PropertyChanged += OnPropertyChanged;
      StatusKey.PropertyChanged += OnPropertyChanged;
      AlignmentFileKey.PropertyChanged += OnPropertyChanged;
      AlignmentKey.PropertyChanged += OnPropertyChanged;
      AlignmentLineKey.PropertyChanged += OnPropertyChanged;
      StationFileKey.PropertyChanged += OnPropertyChanged;
      StationAlignmentKey.PropertyChanged += OnPropertyChanged;
      StationRegionKey.PropertyChanged += OnPropertyChanged;
      Station.PropertyChanged += OnPropertyChanged;
      StationOffset.PropertyChanged += OnPropertyChanged;
      TestTypeKey.PropertyChanged += OnPropertyChanged;
    }

    private void OnPropertyChanged(PropertyBase sender, PropertyChangedEventArgs e)
    {
      PropertyChanged?.Invoke(this, e);
    }

    #endregion

    #region Internal interface

    /// <summary>
    /// Reads one record whose fields appear in the stream in the same order as aoColumnIDs, so each
    /// case must consume exactly the bytes the writer produced for that column.
    /// </summary>
    internal void ReadFromTDS(BinaryReader aoReader, IEnumerable<int> aoColumnIDs)
    {
      if (aoReader == null)
      {
        throw new ArgumentNullException(nameof(aoReader));
      }

      if (aoColumnIDs == null)
      {
        throw new ArgumentNullException(nameof(aoColumnIDs));
      }

      foreach (int liColumnID in aoColumnIDs)
      {
        switch (liColumnID)
        {
          case PropertyID.AlignmentFileKey: // 32
            TaggedDataStorage.ReadParallelData(aoReader, AlignmentFileKey);
            break;
          case PropertyID.AlignmentKey: // 33
            TaggedDataStorage.ReadParallelData(aoReader, AlignmentKey);
            break;
          case PropertyID.AlignmentLineKey: // 34
            TaggedDataStorage.ReadParallelData(aoReader, AlignmentLineKey);
            break;
          case PropertyID.FilterGroupKey: // 40
            TaggedDataStorage.ReadParallelData(aoReader, FilterGroupKey);
            break;
          case PropertyID.Name: // 30
            TaggedDataStorage.ReadParallelData(aoReader, Name);
            break;
          case PropertyID.PassNumber: // 31
            PassNumber.SetValue(aoReader.ReadInt32());
            break;
          case PropertyID.PointTestDateTime: // 25
            Timestamp.SetValue(DateTime.FromBinary(aoReader.ReadInt64()));
            break;
          case PropertyID.PointTestKey: // 29
            TaggedDataStorage.ReadParallelData(aoReader, KeyStorage);
            break;
          case PropertyID.PointTestLatitude: // 26
            Y.SetValue(aoReader.ReadDouble());
            break;
          case PropertyID.PointTestLongitude: // 27
            X.SetValue(aoReader.ReadDouble());
            break;
          case PropertyID.PointTestType: // 28
            {
              // Older files store a numeric test type that is translated into a current test type
              // key here; a value with no mapping gives an empty key.
              var llLegacyTestType = (LegacyTestTypeID)aoReader.ReadInt32();
              var lsTestTypeKey = TranslateTestType(llLegacyTestType);
              TestTypeKey.SetValue(lsTestTypeKey);
              break;
            }
          case PropertyID.PointTestUnit: // 22
            {
              // A unit of None is what WriteDataToTDS writes when the value has no units, so Value
              // keeps its current unit in that case.
              var lkUnit = (eUnit)aoReader.ReadInt32();
              if (lkUnit != eUnit.None)
              {
                Value.SetUnit(lkUnit, false);
              }
              break;
            }
          case PropertyID.PointTestValue: // 21
            Value.SetValue(aoReader.ReadSingle());
            break;
          case PropertyID.Station: //38
            Station.SetValue(aoReader.ReadSingle());
            break;
          case PropertyID.StationAlignmentKey: //36
            TaggedDataStorage.ReadParallelData(aoReader, StationAlignmentKey);
            break;
          case PropertyID.StationFileKey: //35
            TaggedDataStorage.ReadParallelData(aoReader, StationFileKey);
            break;
          case PropertyID.StationOffset: //39
            StationOffset.SetValue(aoReader.ReadSingle());
            break;
          case PropertyID.StationRegionKey: //37
            TaggedDataStorage.ReadParallelData(aoReader, StationRegionKey);
            break;
          case PropertyID.TestGroupKey: //42
            TaggedDataStorage.ReadParallelData(aoReader, TestGroupKey);
            break;
          case PropertyID.TestTypeKey: //43
            TaggedDataStorage.ReadParallelData(aoReader, TestTypeKey);
            break;
          case PropertyID.StatusKey: // 44
            TaggedDataStorage.ReadParallelData(aoReader, StatusKey);
            break;
        }
      }
    }

    /// <summary>
    /// Header order here must match the field order in WriteDataToTDS, because the reader takes
    /// data fields in header order.
    /// </summary>
    internal void WriteHeadersToTDS(BinaryWriter aoWriter)
    {
      if (aoWriter == null)
      {
        throw new ArgumentNullException(nameof(aoWriter));
      }

      //String Columns
      TaggedDataStorage.WriteHeader(aoWriter, KeyStorage);
      TaggedDataStorage.WriteHeader(aoWriter, Timestamp);
      TaggedDataStorage.WriteHeader(aoWriter, Y);
      TaggedDataStorage.WriteHeader(aoWriter, X);
      TaggedDataStorage.WriteHeader(aoWriter, TestTypeKey);
      TaggedDataStorage.WriteHeader(aoWriter, Value);
      TaggedDataStorage.WriteHeader(aoWriter, Name);
      TaggedDataStorage.WriteHeader(aoWriter, PassNumber);

      //in-line columns
      aoWriter.Write(PropertyID.PointTestUnit);
      aoWriter.Write(3); //length of the data
      aoWriter.Write(0);
      aoWriter.Write(0);
      aoWriter.Write(4);

      //New columns in schema version 2
      TaggedDataStorage.WriteHeader(aoWriter, FilterGroupKey);
      TaggedDataStorage.WriteHeader(aoWriter, AlignmentFileKey);
      TaggedDataStorage.WriteHeader(aoWriter, AlignmentKey);
      TaggedDataStorage.WriteHeader(aoWriter, AlignmentLineKey);
      TaggedDataStorage.WriteHeader(aoWriter, StationFileKey);
      TaggedDataStorage.WriteHeader(aoWriter, StationAlignmentKey);
      TaggedDataStorage.WriteHeader(aoWriter, StationRegionKey);
      TaggedDataStorage.WriteHeader(aoWriter, Station);
      TaggedDataStorage.WriteHeader(aoWriter, StationOffset);

      //New columns in schema version 3
      TaggedDataStorage.WriteHeader(aoWriter, TestGroupKey);
      TaggedDataStorage.WriteHeader(aoWriter, StatusKey);
    }

    /// <summary>
    /// Fields must be written in the same order as WriteHeadersToTDS lists them.
    /// </summary>
    internal void WriteDataToTDS(BinaryWriter aoWriter)
    {
      if (aoWriter == null)
      {
        throw new ArgumentNullException(nameof(aoWriter));
      }

      //String Columns
      TaggedDataStorage.WriteData(aoWriter, KeyStorage);
      TaggedDataStorage.WriteData(aoWriter, Timestamp);
      TaggedDataStorage.WriteData(aoWriter, Y);
      TaggedDataStorage.WriteData(aoWriter, X);
      TaggedDataStorage.WriteData(aoWriter, TestTypeKey);
      TaggedDataStorage.WriteData(aoWriter, Value);
      TaggedDataStorage.WriteData(aoWriter, Name);
      TaggedDataStorage.WriteData(aoWriter, PassNumber);

      //in-line columns
      if (Value.NumericInfo.HasUnits)
      {
        aoWriter.Write((int)Value.NumericInfo.Unit.ID);
      }
      else
      {
        aoWriter.Write((int)eUnit.None);
      }

      //New columns in schema version 2
      TaggedDataStorage.WriteData(aoWriter, FilterGroupKey);
      TaggedDataStorage.WriteData(aoWriter, AlignmentFileKey);
      TaggedDataStorage.WriteData(aoWriter, AlignmentKey);
      TaggedDataStorage.WriteData(aoWriter, AlignmentLineKey);
      TaggedDataStorage.WriteData(aoWriter, StationFileKey);
      TaggedDataStorage.WriteData(aoWriter, StationAlignmentKey);
      TaggedDataStorage.WriteData(aoWriter, StationRegionKey);
      TaggedDataStorage.WriteData(aoWriter, Station);
      TaggedDataStorage.WriteData(aoWriter, StationOffset);

      //New columns in schema version 3
      TaggedDataStorage.WriteData(aoWriter, TestGroupKey);
      TaggedDataStorage.WriteData(aoWriter, StatusKey);
    }

    /// <summary>
    /// Maps a stored legacy test type to its current test type key; Unknown and any unlisted value
    /// give an empty string.
    /// </summary>
    private static string TranslateTestType(LegacyTestTypeID aLegacyID)
    {
      switch (aLegacyID)
      {
        case LegacyTestTypeID.Deflection:
          return "28A867592834429E9B0B058FBDECE8A6";
        case LegacyTestTypeID.LayerModuli:
          return "A13A2D74AA2D48B288E106FED020B4A2";
        case LegacyTestTypeID.DPI:
          return "9BD85DBCE0294905AB70CC728C998D4C";
        case LegacyTestTypeID.CBR:
          return "FA2278C5111342D58C81D5D7EA4DA803";
        case LegacyTestTypeID.Density:
          return "1A2BD2421FA644FEA5A67F20E97BCB60";
        case LegacyTestTypeID.MoistureContent:
          return "66FFAC43B64D4A2EB6455294A4FF0AE8";
        case LegacyTestTypeID.RelativeMoistureContent:
          return "EAAFB4AE65294ED0A8A48B85F7C0DAF6";
        case LegacyTestTypeID.DensityNuclearGauge:
          return "A6BFF76FCD1842FEAE9D961ED86153E1";
        case LegacyTestTypeID.DensityCores:
          return "F3C310A37C134F21B08EF0858946B6B1";
        case LegacyTestTypeID.DensitySandCone:
          return "B249BFBC7DB1421FB13C014B2162ADC1";
        case LegacyTestTypeID.MoistureContentOvenDry:
          return "8B2443FDC8724F529606B679D0794E19";
        case LegacyTestTypeID.MoistureContentNuclearGauge:
          return "43F215CB783C4C7AAF47A508D8F667A7";
        case LegacyTestTypeID.MoistureContentSpeedy:
          return "246B36267D564279BFF48544C944C50F";
        case LegacyTestTypeID.TemperatureSurface:
          return "DF9EA697DCB4475A8B8FAA8D96759542";
        default:
          return string.Empty;
      }
    }

    #endregion
  }

  /// <summary>
  /// A collection of spot tests
  /// </summary>
  public sealed class SpotTestCollection : ObservableKeyedCollection<string, SpotTest>
  {
    #region Keyed collections

    /// <summary>
    /// The spatial reference system the collection is in
    /// </summary>
    public LORDATIX.GeoFramework.SpatialReferenceSystem SpatialReference { get; set; }

    #endregion

    #region Private constants

    /// <summary>
    /// Written into every saved file, and Read uses it to pick a reader and to decide whether test
    /// groups need to be assigned.
    /// </summary>
    private const int SpotTestVersion = 3; //version 3 adds (test group, status)
    /// <summary>
    /// Tag that marks a spot test data block; Write emits it twice and Read checks the first.
    /// </summary>
    private const int ciTagID = 20;
    /// <summary>
    /// Tag of the version property in the DATS section.
    /// </summary>
    private const int ciVersionTagID = 41;

    #endregion

    #region Public constants

    /// <summary>
    /// The key for the dielectric spot test group
    /// </summary>
    public const string DielectricKey = "872A8953-13A0-4F1F-A297-1270247BA7B2";

    /// <summary>
    /// The key for the thermal spot test group
    /// </summary>
    public const string ThermalKey = "DD47A52B-FABA-4089-8B1E-69C3D25C23D0";

    /// <summary>
    /// The key for the compactor passes spot test group
    /// </summary>
    public const string CompactorPassesKey = "7A5D4509-08B6-479F-B669-C0273D6D4B4F";

    /// <summary>
    /// The key for the compactor final coverage spot test group
    /// </summary>
    public const string CompactorFinalCoverageKey = "8A271BB6-072D-44C2-AAB5-2B7CAF19BD80";

    /// <summary>
    /// The key for the compactor trial section spot test group
    /// </summary>
    public const string CompactorTrialSectionKey = "7E8A6699-9496-45BF-A9DF-18F976D69DA7";

    #endregion

    #region Public interface

    /// <summary>
    /// Reads a SpotTestCollection from a stream using the standard import schema for spot tests
    /// </summary>
    /// <param name="aoStream">Stream containing data compatible with the standard spot test schema</param>
    /// <returns></returns>
    public eFileImportResult Read(Stream aoStream)
    {
      if (aoStream == null)
      {
        return eFileImportResult.NoValidData;
      }

      BinaryReader loReader = null;

      try
      {
        var loEncoding = new System.Text.ASCIIEncoding();

        // The reader is created without leaveOpen, so disposing it in finally also closes
        // aoStream.
        loReader = new BinaryReader(aoStream);
        var laData = loReader.ReadBytes(8);
        Arrays.Compare(laData, ReaderUtils.Signature);

        // File format version, distinct from the spot test schema version held in the DATS
        // section.
        var liData = loReader.ReadInt32();
        if (liData != 1)
        {
          return eFileImportResult.UnrecognizedVersion;
        }

        // Stays 0 when no DATS section is read, which selects the oldest header layout for a DATP
        // section.
        int liVersion = 0;
        while (true)
        {
          // ReadBytes returns an empty array at the end of the stream, which ends the section
          // loop.
          laData = loReader.ReadBytes(4);
          if (laData.Length == 0)
          {
            break;
          }

          var lsSectionHeader = loEncoding.GetString(laData);
          switch (lsSectionHeader)
          {
            case "DATP":
              {
                liData = loReader.ReadInt32();
                if (liData != ciTagID)
                {
                  break;
                }

                //Read spot test data
                if (liVersion == 0)
                {
                  ReadFromTDS(loReader);
                }
                else if (liVersion <= 3)
                {
                  ReadFromTDS2(loReader);
                }

                break;
              }

            case "DATS":
              {
                //Our Spot Test files started including version information in schema version 3
                // so we have to look for the version information
                liData = loReader.ReadInt32(); //signature id 
                if (liData != ciVersionTagID)
                {
                  return eFileImportResult.Incompatible;
                }

                liData = loReader.ReadInt32(); //version property length
                liData = loReader.ReadInt32(); //reserved (id)
                if (liData != 0)
                {
                  loReader.ReadBytes(liData); //empty string
                }
                liData = loReader.ReadInt32(); //internal prop id
                liData = loReader.ReadInt32(); //version data length

                liVersion = loReader.ReadInt32();

                break;
              }
            default:
              return eFileImportResult.Incompatible;
          }
        }

        // Files before version 3 carry no test group, so one is assigned to each loaded test after
        // all sections are read.
        if (liVersion < 3)
        {
          //In version pre-3, there was no test group, in the test type scheme, Omni was used for all type of tests.
          // Replace those OMNI tests with their appropriate test results
          const int thermalID = -2;
          const int compactorFinalCoverageID = -1;

          int liIndex = 0;
          foreach (var test in this)
          {
            // Pre-3 files mark a thermal (raw data) test with pass -2 and a final coverage test with -1.
            liIndex = test.PassNumber.GetValue();
            if (liIndex == thermalID)
            {
              test.TestGroupKey.SetValue(ThermalKey);
            }
            else if (liIndex == compactorFinalCoverageID)
            {
              test.TestGroupKey.SetValue(CompactorFinalCoverageKey);
            }
            else
            { 
              test.TestGroupKey.SetValue(CompactorPassesKey);
            }
          }
        }

        return eFileImportResult.Success;
      }
      finally
      {
        loReader?.Dispose();
      }
    }

    /// <summary>
    /// Header layout for files without version information; the stored column count is one less
    /// than the number of headers that follow.
    /// </summary>
    private void ReadFromTDS(BinaryReader aoReader)
    {
      int liItemCount = aoReader.ReadInt32();
      int liCount = aoReader.ReadInt32() + 1;
      int liData;

      var laHeaders = new List<int>(liCount);
      // Per header: column ID, one int, a name length and that many bytes, then two ints that are
      // skipped.
      for (int i = 1; i <= liCount; i++)
      {
        liData = aoReader.ReadInt32();
        laHeaders.Add(liData);
        aoReader.ReadInt32();       // hard-coded 1 - no doc
        liData = aoReader.ReadInt32();
        if (liData != 0)
        {
          aoReader.ReadBytes(liData);
        }
        aoReader.ReadInt32();       // hard-coded 1 - repeat count
        aoReader.ReadInt32();       // hard-coded 50331683
      }

      // Change notifications are turned off while items are added in bulk and turned back on
      // afterwards.
      AllowNotifications = false;
      for (int i = 1; i <= liItemCount; i++)
      {
        var lcItem = new SpotTest();
        lcItem.ReadFromTDS(aoReader, laHeaders);
        Add(lcItem);
      }
      AllowNotifications = true;
    }

    /// <summary>
    /// Header layout for schema versions 1 to 3, where the stored column count is the real number
    /// of headers.
    /// </summary>
    private void ReadFromTDS2(BinaryReader aoReader)
    {
      int liItemCount = aoReader.ReadInt32();
      int liCount = aoReader.ReadInt32();
      int liData;

      var laHeaders = new List<int>(liCount);
      for (int i = 1; i <= liCount; i++)
      {
        liData = aoReader.ReadInt32();
        laHeaders.Add(liData);
        aoReader.ReadInt32();       // hard-coded 1 - no doc
        liData = aoReader.ReadInt32();
        if (liData != 0)
        {
          aoReader.ReadBytes(liData);
        }
        aoReader.ReadInt32();       // hard-coded 1 - repeat count
        aoReader.ReadInt32();       // hard-coded 50331683
      }

      for (int i = 1; i <= liItemCount; i++)
      {
        var lcItem = new SpotTest();
        lcItem.ReadFromTDS(aoReader, laHeaders);
        Add(lcItem);
      }
    }

    /// <summary>
    /// Saves this instance.
    /// </summary>
    /// <returns></returns>
    public bool Write(Stream aoStream)
    {
      BinaryWriter loWriter = null;
      var loEncoding = new System.Text.ASCIIEncoding();

      try
      {
        // leaveOpen is true, so the caller's stream stays open after the writer is disposed; the
        // UTF-8 encoding writes no byte order mark and throws on invalid characters.
        loWriter = new BinaryWriter(aoStream, new System.Text.UTF8Encoding(false, true), true);
        loWriter.Write(ReaderUtils.Signature);
        loWriter.Write(1); //file version

        // The version is written before any data so that Read knows the schema before it reaches
        // the DATP section.
        using (var loVersion = new TGInt32(ciVersionTagID))
        {
          loVersion.SetValue(SpotTestVersion);
          TaggedDataStorage.Write(loVersion, loWriter);
        }

        // An empty collection writes no data section, and Read then succeeds with no items.
        if (this.Count != 0)
        {
          loWriter.Write(loEncoding.GetBytes("DATP"));
          loWriter.Write(ciTagID);
          loWriter.Write(this.Count);
          loWriter.Write(ciTagID);

          //Don't open a new header block on each item
          bool lbWroteHeaders = false;

          foreach (var lcItem in this)
          {
            if (!lbWroteHeaders)
            {
              lcItem.WriteHeadersToTDS(loWriter);
              lbWroteHeaders = true;
            }

            lcItem.WriteDataToTDS(loWriter);
          }
        }

        return true;
      }
      catch
      {
        return false;
      }
      finally
      {
        loWriter?.Dispose();
      }
    }

    #endregion
  }
}
