' Holds one data file of per-point machine readings as a collection of tagged properties, where a
' point's values sit at the same index across arrays such as Timestamp, Easting, Northing and the
' measurement arrays. The constructor registers every tag and builds Measurements, a fixed map
' from data source to array that DataSource, the typed lookups, Filter and FindIcmvDataSource all
' go through. Read fills the properties from XML and then derives the machine category, spatial
' reference, speed units and sample width, while Write saves the properties back to an XML file
' named from Key. Filter copies a subset of points into a new DataFile, and CreateSortByTime
' builds the time order and time range for it.
Option Strict On

Imports System.Runtime.CompilerServices
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Common
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Languages

''' <summary>
''' Keyed by a string that is generated at construction or read from the FileKey tag; disposing
''' deletes the file at FilePath.
''' </summary>
Public NotInheritable Class DataFile
	Implements IDisposable, IKey(Of String)
	Public Const cPassCountLimit As Integer = 20I
	''' <summary>
	''' Written as the Version attribute of every saved file, whereas Read keeps the attribute of
	''' the loaded file in Version.
	''' </summary>
	Public Const cVersion As Integer = 5
	''' <summary>
	''' Integer IDs that key each entry in Properties; every tag getter below looks its property up
	''' by one of these.
	''' </summary>
	Private Enum eFileTagID
		FileKey = 1
		Northing = 2
		Easting = 3
		PrimaryRMV = 4

		Name = 9
		MachineType = 10
		Speed = 11
		Frequency = 12
		Amplitude = 13
		SurfaceTemperature = 14
		PassCount = 16
		MachineModel = 21
		DrumWidth = 22
		Timestamp = 29

		RollerDirection = 31

		SensorLocation = 37
		OriginalHeaders = 40
		Heading = 42
		CompactionMode = 45
		SensorIndex = 49

		OriginalIndex = 51
		SensorCount = 52
		RecordedEasting = 53
		RecordedNorthing = 54
		SampleLength = 55
		CoverageType = 56
		SampleWidth = 57
		FileID = 58
		DesignName = 60
		MaxPass = 61
		Derived = 63
		ICMV1Type = 64

		SpatialReferenceAuthority = 66
		SpatialReferenceName = 67
		SpatialReferenceWKID = 68
		SpatialReferenceParameters = 69

		LeftX = 70
		LeftY = 71
		RightX = 72
		RightY = 73

		WebMercatorEasting = 74
		WebMercatorNorthing = 75
		LocationSortedIndexes = 76

		MaxPassUnfiltered = 78
		MachineCategory = 79
		ICMVName = 80
		ICImpacts = 81
		TimeSortedIndexes = 82

		Dielectric = 83
		AirVoids = 84
		DielectricHeight = 85
		DielectricQuality = 86
		SensorID = 87
		SensorOffset = 88
		MinTimestamp = 89
		MaxTimestamp = 90

	End Enum
	''' <summary>
	''' One TGSingleArray per ICMV source, saved and loaded under a separate Measurements element so
	''' they stay apart from the file tags in Properties.
	''' </summary>
	Private ReadOnly _NewMeasurements As PropertyCollection
	Private ReadOnly Property NewMeasurements() As PropertyCollection
		Get
			Return _NewMeasurements
		End Get
	End Property
	''' <summary>
	''' Holds every tag registered in the constructor; most getters below are lookups into it, so
	''' they only work after the constructor's Add calls.
	''' </summary>
	Private ReadOnly _Properties As PropertyCollection
	Private ReadOnly Property Properties() As PropertyCollection
		Get
			Return _Properties
		End Get
	End Property
	''' <summary>
	''' Folder passed to each array property and used to build FilePath.
	''' </summary>
	Private ReadOnly _MappingPath As String
	Private ReadOnly Property MappingPath() As String
		Get
			Return _MappingPath
		End Get
	End Property
	''' <summary>
	''' Not stored in Properties; Read fills it from the spatial reference tags and Write copies it
	''' back into them.
	''' </summary>
	Public Property SpatialReference() As SpatialReferenceSystem
		Get
			Return _SpatialReference
		End Get
		Set(ByVal aoSpatialReferenceSystem As SpatialReferenceSystem)
			_SpatialReference = aoSpatialReferenceSystem
		End Set
	End Property
#If DEBUG Then
#Disable Warning IDE0044
#End If
	Private _SpatialReference As SpatialReferenceSystem
#If DEBUG Then
#Enable Warning IDE0044
#End If

	''' <summary>
	''' Keys are fixed in the constructor: eight arrays from Properties plus every array in
	''' NewMeasurements, and each value is a TGSingleArray.
	''' </summary>
	Public ReadOnly Property Measurements() As ReadOnlyDictionary(Of eDataSource, ArrayPropertyBase)
		Get
			Return _Measurements
		End Get
	End Property
#If DEBUG Then
#Disable Warning IDE0044
#End If
	Private _Measurements As ReadOnlyDictionary(Of eDataSource, ArrayPropertyBase)
#If DEBUG Then
#Enable Warning IDE0044
#End If
#Region "  File Variables  "

	Private mFilePath As String = ""
	''' <summary>
	''' The getter computes the path from MappingPath and Key on first read and caches it, so a
	''' later change of Key, such as the one in Read, does not move the file; the setter throws once
	''' any value, including that cached one, is present.
	''' </summary>
	Public Property FilePath() As String

		Get
			If String.IsNullOrEmpty(mFilePath) Then
				mFilePath = System.IO.Path.Combine(MappingPath, String.Concat(Key, ".xml"))
			End If
			Return mFilePath

		End Get
		Private Set(ByVal value As String)
			If String.IsNullOrEmpty(mFilePath) Then
				mFilePath = value
			Else
				Throw New InvalidOperationException("FilePath can only be set once.")
			End If
		End Set

	End Property
	Private mVersion As Integer
	''' <summary>
	''' Version attribute from the last Read; zero until then.
	''' </summary>
	Public Property Version() As Integer
		Get
			Return mVersion
		End Get
		Private Set(ByVal value As Integer)
			mVersion = value
		End Set
	End Property
#End Region
#Region " Interface "
	''' <summary>
	''' Generated in the constructor and replaced by the FileKey tag in Read; it names the XML file.
	''' </summary>
	Public ReadOnly Property Key() As String Implements IKey(Of String).Key
		Get
			Return mKey
		End Get
	End Property
	Private mKey As String
	''' <summary>
	''' Created in the constructor but never added to Properties, so Read and Write do not carry it
	''' and Dispose releases it on its own.
	''' </summary>
	Private _RecordedHeading As TGSingleArray
	''' <summary>
	''' Same instance as the Heading entry in Properties, kept in a field for direct access.
	''' </summary>
	Private _Heading As TGSingleArray

	Public ReadOnly Property CoverageType() As CoverageType
		Get
			Return DirectCast(Properties(eFileTagID.CoverageType), CoverageType)
		End Get
	End Property
	Public ReadOnly Property OriginalHeaders() As TGString
		Get
			Return Properties.ItemAsString(eFileTagID.OriginalHeaders)
		End Get
	End Property
	Public ReadOnly Property Name() As TGString
		Get
			Return Properties.ItemAsString(eFileTagID.Name)
		End Get
	End Property

	Public ReadOnly Property MachineCategory() As MachineCategory
		Get
			Return Properties.ItemAs(Of MachineCategory)(eFileTagID.MachineCategory)
		End Get
	End Property

	Private ReadOnly Property MachineType() As MachineType
		Get
			Return Properties.ItemAs(Of MachineType)(eFileTagID.MachineType)
		End Get
	End Property

	''' <summary>
	''' Reads the SensorCount tag.
	''' </summary>
	Public ReadOnly Property MaxSensorCount() As TGInt32
		Get
			Return Properties.ItemAsInt32(eFileTagID.SensorCount)
		End Get
	End Property

	Private ReadOnly Property DrumWidth() As TGSingle
		Get
			Return Properties.ItemAsSingle(eFileTagID.DrumWidth)
		End Get

	End Property

	Public ReadOnly Property SampleLength() As TGSingle
		Get
			Return DirectCast(Properties(eFileTagID.SampleLength), TGSingle)
		End Get
	End Property

	Public ReadOnly Property SampleWidth() As TGSingle
		Get
			Return DirectCast(Properties(eFileTagID.SampleWidth), TGSingle)
		End Get
	End Property

	Private ReadOnly Property SpatialReferenceAuthority() As TGString
		Get
			Return Properties.ItemAsString(eFileTagID.SpatialReferenceAuthority)
		End Get
	End Property

	Private ReadOnly Property SpatialReferenceWKID() As TGInt32
		Get
			Return Properties.ItemAsInt32(eFileTagID.SpatialReferenceWKID)
		End Get
	End Property

	Private ReadOnly Property SpatialReferenceParameters() As TGString
		Get
			Return Properties.ItemAsString(eFileTagID.SpatialReferenceParameters)
		End Get
	End Property
	Public ReadOnly Property MinTimestamp() As TGDateTime
		Get
			Return Properties.ItemAsDateTime(eFileTagID.MinTimestamp)
		End Get
	End Property

	Public ReadOnly Property MaxTimestamp() As TGDateTime
		Get
			Return Properties.ItemAsDateTime(eFileTagID.MaxTimestamp)
		End Get
	End Property


	Friend ReadOnly Property RecordedNorthing() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.RecordedNorthing)
		End Get
	End Property
	Friend ReadOnly Property RecordedEasting() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.RecordedEasting)
		End Get
	End Property
	Friend ReadOnly Property RecordedHeading() As TGSingleArray
		Get
			Return _RecordedHeading
		End Get
	End Property
	Friend ReadOnly Property Heading() As TGSingleArray
		Get
			Return _Heading
		End Get
	End Property
	Public ReadOnly Property Timestamp() As TGDateTimeArray
		Get
			Return Properties.ItemAsDateTimeArray(eFileTagID.Timestamp)
		End Get
	End Property
	Friend ReadOnly Property LeftX() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.LeftX)
		End Get
	End Property
	Friend ReadOnly Property LeftY() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.LeftY)
		End Get
	End Property
	Friend ReadOnly Property RightX() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.RightX)
		End Get
	End Property
	Friend ReadOnly Property RightY() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.RightY)
		End Get
	End Property
	Public ReadOnly Property Northing() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.Northing)
		End Get
	End Property
	Public ReadOnly Property Easting() As TGDoubleArray
		Get
			Return Properties.ItemAsDoubleArray(eFileTagID.Easting)
		End Get
	End Property
	Friend ReadOnly Property Speed() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.Speed)
		End Get
	End Property
	Friend ReadOnly Property Frequency() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.Frequency)
		End Get
	End Property
	Friend ReadOnly Property Amplitude() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.Amplitude)
		End Get
	End Property
	Friend ReadOnly Property SurfaceTemperature() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.SurfaceTemperature)
		End Get
	End Property
	Friend ReadOnly Property Dielectric() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.Dielectric)
		End Get
	End Property
	Friend ReadOnly Property DielectricHeight() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.DielectricHeight)
		End Get
	End Property
	Friend ReadOnly Property DielectricQuality() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.DielectricQuality)
		End Get
	End Property

	Friend ReadOnly Property CompactionMode() As CompactionModeArray
		Get
			Return DirectCast(Properties(eFileTagID.CompactionMode), CompactionModeArray)
		End Get
	End Property
	Friend ReadOnly Property RollerDirection() As RollerDirectionArray
		Get
			Return DirectCast(Properties(eFileTagID.RollerDirection), RollerDirectionArray)

		End Get
	End Property
	''' <summary>
	''' Reads the MachineModel tag.
	''' </summary>
	Friend ReadOnly Property MachineID() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.MachineModel)

		End Get
	End Property
	Public ReadOnly Property DesignName() As TGInt32Array
		Get
			Return DirectCast(Properties(eFileTagID.DesignName), TGInt32Array)
		End Get
	End Property
	Friend ReadOnly Property SensorIndex() As TGByteArray
		Get
			Return Properties.ItemAsByteArray(eFileTagID.SensorIndex)
		End Get
	End Property
	Friend ReadOnly Property SensorOffset() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.SensorOffset)
		End Get
	End Property
	Friend ReadOnly Property SensorID() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.SensorID)
		End Get
	End Property
	Friend ReadOnly Property OriginalIndex() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.OriginalIndex)
		End Get
	End Property
	Public ReadOnly Property Derived() As TGBoolean
		Get
			Return DirectCast(Properties(eFileTagID.Derived), TGBoolean)
		End Get
	End Property
	Public ReadOnly Property FileID() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.FileID)
		End Get
	End Property
	Public ReadOnly Property TimeSortedIndexes() As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eFileTagID.TimeSortedIndexes)
		End Get
	End Property
	Friend ReadOnly Property ICImpacts() As TGSingleArray
		Get
			Return Properties.ItemAsSingleArray(eFileTagID.ICImpacts)
		End Get
	End Property
#End Region
	''' <summary>
	''' Array tags receive aMappingPath while scalar tags do not. After registering the tags, the
	''' constructor sets display units, builds Measurements and assigns a new Key.
	''' </summary>
	Public Sub New(ByVal aMappingPath As String)
		_MappingPath = aMappingPath
		'>>Fields Mapped to Properties
		_Properties = New PropertyCollection
		'Add all properties to the collection even if we don't mapp them.  this way we can serialize things nicely.
		'>>File Tags
		Properties.Add(eFileTagID.FileKey, eDataType.DTString)
		Properties.Add(eFileTagID.RecordedEasting, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.RecordedNorthing, eDataType.DTDoubleArray, aMappingPath)
		_RecordedHeading = New TGSingleArray(aMappingPath)
		Properties.Add(eFileTagID.Easting, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.Northing, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.LeftX, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.LeftY, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.RightX, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.RightY, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.PrimaryRMV, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.Name, eDataType.DTString)
		Properties.Add(eFileTagID.Amplitude, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.Frequency, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.Speed, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.SurfaceTemperature, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.Dielectric, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.DielectricHeight, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.DielectricQuality, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.AirVoids, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.PassCount, eDataType.DTByteArray, aMappingPath)
		Properties.Add(eFileTagID.DrumWidth, eDataType.DTSingle)
		Properties.Add(eFileTagID.MachineModel, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.Timestamp, eDataType.DTDateTimeArray, aMappingPath)
		Properties.Add(eFileTagID.OriginalIndex, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.OriginalHeaders, eDataType.DTString)
		' Built with its own tag ID so the same object lives in both _Heading and Properties.
		_Heading = New TGSingleArray(eFileTagID.Heading, "", aMappingPath)
		Properties.Add(Heading)
		Properties.Add(eFileTagID.SensorID, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.SensorIndex, eDataType.DTByteArray, aMappingPath)
		Properties.Add(eFileTagID.SensorOffset, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.SensorCount, eDataType.DTInt32)
		Properties.Add(eFileTagID.SampleLength, eDataType.DTSingle)
		Properties.Add(eFileTagID.SampleWidth, eDataType.DTSingle)
		Properties.Add(eFileTagID.FileID, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.DesignName, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.MaxPass, eDataType.DTInt32)
		Properties.Add(eFileTagID.Derived, eDataType.DTBoolean)
		Properties.Add(eFileTagID.WebMercatorEasting, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.WebMercatorNorthing, eDataType.DTDoubleArray, aMappingPath)
		Properties.Add(eFileTagID.LocationSortedIndexes, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.TimeSortedIndexes, eDataType.DTInt32Array, aMappingPath)
		Properties.Add(eFileTagID.ICImpacts, eDataType.DTSingleArray, aMappingPath)
		Properties.Add(eFileTagID.MaxPassUnfiltered, eDataType.DTInt32)
		Properties.Add(eFileTagID.ICMVName, eDataType.DTString)
		Properties.Add(eFileTagID.MinTimestamp, eDataType.DTDateTime)
		Properties.Add(eFileTagID.MaxTimestamp, eDataType.DTDateTime)
		Properties.Add(eFileTagID.SpatialReferenceAuthority, eDataType.DTString)
		Properties.Add(eFileTagID.SpatialReferenceName, eDataType.DTString)
		Properties.Add(eFileTagID.SpatialReferenceParameters, eDataType.DTString)
		Properties.Add(eFileTagID.SpatialReferenceWKID, eDataType.DTInt32)
		Properties.Add(New CoverageType(eFileTagID.CoverageType, "CoverageType"))
		Properties.Add(New CompactionModeArray(eFileTagID.CompactionMode, "CompactionMode", aMappingPath))
		Properties.Add(New RollerDirectionArray(eFileTagID.RollerDirection, "RollerDirection", aMappingPath))
		Properties.Add(New MachineType(eFileTagID.MachineType, "MachineType"))
		Properties.Add(New MachineCategory(eFileTagID.MachineCategory, String.Empty))
		Properties.Add(New ICMVType(eFileTagID.ICMV1Type, "ICMV1Type"))
		' These unit settings go through getters that look up Properties, so they must follow the
		' Add calls above.
		DielectricHeight.NumericInfo.InitializeUnits(eUnit.SeparationHeightQuantity)
		DielectricHeight.NumericInfo.NumberDecimalDigits = 2I
		SurfaceTemperature.NumericInfo.InitializeUnits(eUnit.Temperature)
		Frequency.NumericInfo.InitializeUnits(False, eUnit.Frequency, eUnit.Frequency)
		Frequency.NumericInfo.NumberDecimalDigits = 0I
		Amplitude.NumericInfo.InitializeUnits(eUnit.SeparationHeightQuantity, eUnit.SeparationHeightQuantity, eUnit.HeightQuantity)
		Amplitude.NumericInfo.NumberDecimalDigits = 2I
		SampleWidth.NumericInfo.InitializeUnits(eUnit.SeparationHeightQuantity, eUnit.SampleAreaQuantity, eUnit.HeightQuantity)
		SampleLength.NumericInfo.InitializeUnits(eUnit.SeparationHeightQuantity, eUnit.SampleAreaQuantity, eUnit.HeightQuantity)
		DrumWidth.NumericInfo.InitializeUnits(eUnit.DistanceQuantity)
		Northing.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		Easting.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		RecordedNorthing.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		RecordedEasting.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		LeftX.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		LeftY.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		RightX.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		RightY.NumericInfo.InitializeUnits(eUnit.CoordinateQuantity)
		ICImpacts.NumericInfo.NumberDecimalDigits = 1
		' Each array takes its ID from the source's enum value and its name from the enum member
		' name.
		_NewMeasurements = New PropertyCollection
		Dim loSource As eDataSource
		Dim loTarget As TGSingleArray
		For Each loSource In DataSourceType.IcmvSources
			loTarget = New TGSingleArray(CInt(loSource), loSource.ToString("g"), aMappingPath)
			NewMeasurements.Add(loTarget)
		Next loSource

		' The capacity of 8 covers only the fixed entries; the ICMV entries grow the dictionary.
		' An ICMV source equal to one of these eight keys would make Dictionary.Add throw
		' ArgumentException.
		Dim loMeasurements As New Dictionary(Of eDataSource, ArrayPropertyBase)(8)
		loMeasurements.Add(eDataSource.IcmvAmplitude, Amplitude)
		loMeasurements.Add(eDataSource.IcmvFrequency, Frequency)
		loMeasurements.Add(eDataSource.EdvICImpact, ICImpacts)
		loMeasurements.Add(eDataSource.IcmvSpeed, Speed)
		loMeasurements.Add(eDataSource.IcmvSurfaceTemperature, SurfaceTemperature)
		loMeasurements.Add(eDataSource.IcmvDielectric, Dielectric)
		loMeasurements.Add(eDataSource.IcmvSoilElevation, DielectricHeight)
		loMeasurements.Add(eDataSource.IcmvSoilQuality, DielectricQuality)
		Dim loTarget2 As ArrayPropertyBase
		For Each loTarget2 In NewMeasurements
			' The cast back to eDataSource holds because each ID was set from CInt(loSource)
			' above.
			loMeasurements.Add(CType(loTarget2.ID, eDataSource), loTarget2)
		Next loTarget2
		_Measurements = New ReadOnlyDictionary(Of eDataSource, ArrayPropertyBase)(loMeasurements)
		' This must run after _Measurements is assigned, because the lookup goes through
		' Measurements. OriginalRoadWidth is none of the sources added above, so the lookup gives
		' Nothing and the units are set only when it is one.
		DataSourceAsSingle(eDataSource.OriginalRoadWidth)?.NumericInfo.InitializeUnits(eUnit.SeparationHeightQuantity, eUnit.SeparationHeightQuantity, eUnit.SeparationHeightQuantity)
		' The new Key is also written to the FileKey tag so that Write saves it; Read overwrites
		' both.
		mKey = ReaderUtils.CreateKey
		Properties.ItemAsString(eFileTagID.FileKey).SetValue(mKey)
	End Sub
#Region "  IDisposable Support  "
	Private disposedValue As Boolean

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
	''' <summary>
	''' Disposes RecordedHeading and each registered property, empties NewMeasurements and deletes
	''' the file at FilePath. disposedValue is set even on the non-disposing path, so any later call
	''' does nothing.
	''' </summary>
	Private Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				RecordedHeading?.Dispose()
				For Each lpProperty As PropertyBase In Properties
					lpProperty?.Dispose()
				Next lpProperty
				NewMeasurements.Clear()
				' FilePath computes and caches the Key-based path if none is set, so this removes
				' the file that Write creates.
				Utility.DeleteFile(FilePath)
			End If
		End If
		Me.disposedValue = True
	End Sub
#End Region
	''' <summary>
	''' Looks in Measurements first, then maps the remaining sources to their arrays in Properties
	''' or the heading field; any other source returns Nothing.
	''' </summary>
	Public Function DataSource(ByVal aiItem As eDataSource) As ArrayPropertyBase
		Dim loProperty As ArrayPropertyBase = Nothing
		If Not Measurements.TryGetValue(aiItem, loProperty) Then
			Select Case aiItem
				Case eDataSource.Northing
					loProperty = Northing
				Case eDataSource.Easting
					loProperty = Easting
				Case eDataSource.Timestamp
					loProperty = Timestamp
				Case eDataSource.MachineID
					loProperty = MachineID
				Case eDataSource.DesignName
					loProperty = DesignName
				Case eDataSource.SensorID
					loProperty = SensorID
				Case eDataSource.SensorIndex
					loProperty = SensorIndex
				Case eDataSource.SensorOffset
					loProperty = SensorOffset
				Case eDataSource.OriginalIndex
					loProperty = OriginalIndex
				Case eDataSource.FileID
					loProperty = FileID
				Case eDataSource.CompactionMode
					loProperty = CompactionMode
				Case eDataSource.RollerDirection
					loProperty = RollerDirection
				Case eDataSource.Heading
					loProperty = Heading
				Case eDataSource.RecordedEasting
					loProperty = RecordedEasting
				Case eDataSource.RecordedNorthing
					loProperty = RecordedNorthing

			End Select
		End If
		Return loProperty
	End Function
	''' <summary>
	''' Unlike DataSource, the typed lookups search only Measurements, so sources such as Northing
	''' or Timestamp give Nothing, and a found entry of another array type also gives Nothing
	''' through TryCast.
	''' </summary>
	Public Function DataSourceAsByte(ByVal aiItem As eDataSource) As TGByteArray
		Dim loProperty As ArrayPropertyBase = Nothing
		Dim loResult As TGByteArray = Nothing
		If Measurements.TryGetValue(aiItem, loProperty) Then
			loResult = TryCast(loProperty, TGByteArray)
		End If
		Return loResult
	End Function
	Public Function DataSourceAsInt32(ByVal aiItem As eDataSource) As TGInt32Array
		Dim loProperty As ArrayPropertyBase = Nothing
		Dim loResult As TGInt32Array = Nothing
		If Measurements.TryGetValue(aiItem, loProperty) Then
			loResult = TryCast(loProperty, TGInt32Array)
		End If
		Return loResult
	End Function
	Public Function DataSourceAsDouble(ByVal aiItem As eDataSource) As TGDoubleArray
		Dim loProperty As ArrayPropertyBase = Nothing
		Dim loResult As TGDoubleArray = Nothing
		If Measurements.TryGetValue(aiItem, loProperty) Then
			loResult = TryCast(loProperty, TGDoubleArray)
		End If
		Return loResult
	End Function
	Public Function DataSourceAsSingle(ByVal aiItem As eDataSource) As TGSingleArray
		Dim loProperty As ArrayPropertyBase = Nothing
		Dim loResult As TGSingleArray = Nothing
		If Measurements.TryGetValue(aiItem, loProperty) Then
			loResult = TryCast(loProperty, TGSingleArray)
		End If
		Return loResult
	End Function
	''' <summary>
	''' Maps a display name, compared after ToUpperInvariant, to its ICMV source and returns that
	''' array. "SAKAI CMV" and "CCV" both map to CcvIcmv. An unmatched name leaves lmDataSource at
	''' the enum's zero value, so the result then depends on whether that value is a Measurements
	''' key. A Nothing name throws NullReferenceException.
	''' </summary>
	Friend Function IcmvDataSourceFromName(ByVal asName As String) As TGSingleArray
		Dim loProperty As ArrayPropertyBase = Nothing
		Dim lmDataSource As eDataSource
		Dim loResult As TGSingleArray = Nothing
		Select Case asName.ToUpperInvariant
			Case "BOMAG CMV"
				lmDataSource = eDataSource.BomagIcmv
			Case "CATERPILLAR CMV"
				lmDataSource = eDataSource.CatIcmv
			Case "CCV"
				lmDataSource = eDataSource.CcvIcmv
			Case "DYNAPAC CMV"
				lmDataSource = eDataSource.DynapacIcmv
			Case "DYNAPAC E-VIB1"
				lmDataSource = eDataSource.DynapacEvib1Icmv
			Case "DYNAPAC E-VIB2"
				lmDataSource = eDataSource.DynapacEvib2Icmv
			Case "ECONOMIZER"
				lmDataSource = eDataSource.EconomizerIcmv
			Case "EDV"
				lmDataSource = eDataSource.EdvIcmv
			Case "EVIB"
				lmDataSource = eDataSource.EvibIcmv
			Case "HMV"
				lmDataSource = eDataSource.HmvIcmv
			Case "LEICA CMV"
				lmDataSource = eDataSource.LeicaIcmv
			Case "MCI"
				lmDataSource = eDataSource.MciIcmv
			Case "MDP"
				lmDataSource = eDataSource.MdpIcmv
			Case "SAKAI CMV"
				lmDataSource = eDataSource.CcvIcmv
			Case "TOPCON CMV"
				lmDataSource = eDataSource.TopconIcmv
			Case "TRIMBLE CMV"
				lmDataSource = eDataSource.TrimbleIcmv
			Case "VOLVO CMV"
				lmDataSource = eDataSource.VolvoIcmv
			Case "VÖLKEL CMV"
				lmDataSource = eDataSource.VolkelIcmv
			Case Else

		End Select
		If Measurements.TryGetValue(lmDataSource, loProperty) Then
			loResult = TryCast(loProperty, TGSingleArray)
		End If
		Return loResult
	End Function
	''' <summary>
	''' Returns the first source, in IcmvSources order, whose array holds any values, or None. The
	''' indexer cannot miss, because the constructor added every IcmvSources entry to Measurements.
	''' </summary>
	Public Function FindIcmvDataSource() As eDataSource
		For Each loItem As eDataSource In DataSourceType.IcmvSources
			If Measurements(loItem).Length > 0 Then Return (loItem)
		Next
		Return (eDataSource.None)
	End Function
	Public Sub Sort()
		CreateSortByTime()
	End Sub

	''' <summary>
	''' Expects a DataFile element laid out the way Write produces it: the tags, a Version attribute
	''' and a Measurements child. A Nothing navigator throws ArgumentNullException.
	''' </summary>
	Public Sub Read(ByVal aoNavigator As XPathNavigator, ByVal aiProjectMachineCategory As eMachineCategory)
		If aoNavigator Is Nothing Then Throw (New ArgumentNullException("aoNavigator"))
		PropertiesXmlReader.LoadData(Properties, aoNavigator)
		Version = System.Xml.XmlConvert.ToInt32(aoNavigator.SelectSingleNode("@Version").Value)
		PropertiesXmlReader.LoadData(NewMeasurements, aoNavigator.SelectSingleNode("Measurements"))
		' Replaces the constructor's key with the stored one; FilePath keeps any value it has
		' already cached.
		mKey = Properties.ItemAsString(eFileTagID.FileKey).GetValue
		If String.IsNullOrEmpty(FilePath) Then
			FilePath = System.IO.Path.Combine(MappingPath, String.Concat(Key, ".xml"))
		End If
		' The category is derived from MachineType, and a None result falls back to the project's
		' category.
		ReaderUtils.UpdateMachineCategory(MachineType.GetValue, MachineCategory)
		If MachineCategory.GetValue = eMachineCategory.None Then
			MachineCategory.SetValue(aiProjectMachineCategory)
		End If
		' A positive WKID wins; otherwise a non-empty parameters string is used, and if neither
		' applies SpatialReference keeps its current value.
		Dim liWKID As Integer = SpatialReferenceWKID.GetValue
		If SpatialReferenceWKID.GetValue() > 0 Then
			SpatialReference = KnownSpatialReferences.Find(SpatialReferenceAuthority.GetValue(), liWKID)
		ElseIf SpatialReferenceParameters.Length > 0 Then
			SpatialReference = KnownSpatialReferences.Find(SpatialReferenceAuthority.GetValue(), SpatialReferenceParameters.GetValue)
		End If
		' Rollers get distance-per-frequency and distance-per-time units. Other machines change
		' Speed units only when it already has units. Both cases keep the current unit ID as the
		' first argument.
		If MachineCategory.GetValue = eMachineCategory.Roller Then
			Speed.NumericInfo.InitializeUnits(Speed.NumericInfo.Unit.ID, eUnit.DistancePerFrequency, eUnit.DistancePerTime)
		ElseIf Speed.NumericInfo.HasUnits Then
			Speed.NumericInfo.InitializeUnits(Speed.NumericInfo.Unit.ID, eUnit.VelocityQuantity, eUnit.VelocityQuantity)
		End If
		' The drum width is copied together with its own unit ID.
		If SampleWidth.GetValue = 0D AndAlso DrumWidth.GetValue <> 0D Then
			'We don't have a sample width but we have a drum width.
			SampleWidth.SetValue(DrumWidth.GetValue, DrumWidth.NumericInfo.Unit.ID)
		End If

	End Sub

	''' <summary>
	''' Copies SpatialReference into its three tags before the Try, so SpatialReference must be set;
	''' a Nothing value throws to the caller instead of returning False. Any failure inside the Try
	''' returns False.
	''' </summary>
	Public Function Write() As Boolean
		SpatialReferenceAuthority.SetValue(SpatialReference.Authority)
		SpatialReferenceParameters.SetValue(SpatialReference.Parameters)
		SpatialReferenceWKID.SetValue(SpatialReference.WellKnownID)
		Dim xmlSettings As New Xml.XmlWriterSettings
		xmlSettings.Encoding = System.Text.Encoding.Unicode
		xmlSettings.Indent = True
		Try
			If String.IsNullOrEmpty(FilePath) Then
				FilePath = System.IO.Path.Combine(MappingPath, String.Concat(Key, ".xml"))
			End If
			' FileMode.Create overwrites an existing file, and FileShare.None keeps other handles
			' out until the Using ends.
			Using loStream As New System.IO.FileStream(FilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, IO.FileShare.None)
				Using loWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(loStream, xmlSettings)
					' This layout is what Read expects: a Version attribute on DataFile, then the
					' tags, then NewMeasurements inside a Measurements element.
					loWriter.WriteStartElement("DataFile")
					loWriter.WriteAttributeString("Version", CType(cVersion, String))
					PropertiesXmlWriter.Write(Properties, loWriter)
					loWriter.WriteStartElement("Measurements")
					PropertiesXmlWriter.Write(NewMeasurements, loWriter)
					loWriter.WriteEndElement()
					loWriter.WriteEndElement()
				End Using
			End Using
			Return (True)
		Catch
			Return (False)
		End Try
	End Function

#Region "  Methods  "

#Region "    Public Methods  "
	''' <summary>
	''' Builds TimeSortedIndexes, the point indexes in time order, along with MinTimestamp and
	''' MaxTimestamp. It returns at once when TimeSortedIndexes already has one entry per timestamp,
	''' so timestamps replaced by a set of the same count keep the old order and range.
	''' </summary>
	Public Sub CreateSortByTime()
		If TimeSortedIndexes.Length = Timestamp.Length Then Return

		' lbIsSorted becomes True when any timestamp is smaller than the one before it, meaning a
		' sort is needed; for example, ticks [5, 3, 9] set it at the first pair.
		Dim lbIsSorted As Boolean
		Dim laTimes() As Long = Timestamp.GetValuesAsTicks
		For liCounter As Integer = 0I To laTimes.Length - 2I
			If laTimes(liCounter) > laTimes(liCounter + 1I) Then
				lbIsSorted = True
				Exit For
			End If
		Next liCounter
		' Identity order 0 to n-1, used unchanged when the times are already ascending.
		Dim laIndex() As Integer = Arrays.CreateSequentialArrayInt32(0I, laTimes.Length)
		Dim liFirstTime As Long
		Dim liLastTime As Long

		If lbIsSorted Then
			If SensorIndex.Length = 0I Then
				' Sorts the ticks and the indexes together: [5, 3, 9] gives ticks [3, 5, 9] and
				' indexes [1, 0, 2], so First and Last are the time range. Array.Sort is not
				' stable, so equal times may come in any index order.
				Array.Sort(laTimes, laIndex)
				liFirstTime = laTimes.First
				liLastTime = laTimes.Last
			Else
				' When SensorIndex has values, equal times are ordered by index so that points
				' sharing a timestamp keep their file order. laTimes stays unsorted, so the range
				' is read through the first and last sorted index.
				Array.Sort(laIndex, Function(a As Integer, b As Integer) As Integer
									   If laTimes(a) < laTimes(b) Then Return (-1)
									   If laTimes(a) > laTimes(b) Then Return (1)
									   If a < b Then Return (-1)
									   If a > b Then Return (1)
									   Return (0)
								   End Function)
				liFirstTime = laTimes(laIndex.First)
				liLastTime = laTimes(laIndex.Last)
			End If

		Else
			liFirstTime = laTimes.First
			liLastTime = laTimes.Last
		End If

		TimeSortedIndexes.SetValues(laIndex)
		' Ticks are turned back into Date values with an unspecified kind.
		MinTimestamp.SetValue(New Date(liFirstTime))
		MaxTimestamp.SetValue(New Date(liLastTime))
	End Sub

	''' <summary>
	''' For rollers with equal, non-empty Frequency and Speed arrays, stores frequency divided by
	''' speed, in DistancePerTime units, in ICImpacts. A NaN input or a speed below 44 gives NaN:
	''' frequency 30 and speed 60 give 0.5, while speed 40 gives NaN. In any other case ICImpacts is
	''' left as it was.
	''' </summary>
	Friend Sub CalculateImpacts()
		If MachineCategory.GetValue = eMachineCategory.Roller AndAlso Frequency.Length = Speed.Length AndAlso Frequency.Length > 0I Then
			Dim laFrequency() As Single = Frequency.GetValues(eUnit.Frequency)
			Dim laSpeed() As Single = Speed.GetValues(eUnit.DistancePerTime)
			For liCounter As Integer = 0I To laFrequency.Length - 1I
				If Single.IsNaN(laFrequency(liCounter)) OrElse
								Single.IsNaN(laSpeed(liCounter)) OrElse
								laSpeed(liCounter) < 44.0! Then
					laFrequency(liCounter) = Single.NaN
				Else
					laFrequency(liCounter) = laFrequency(liCounter) / laSpeed(liCounter)
				End If
			Next liCounter
			ICImpacts.SetValues(laFrequency)
		End If
	End Sub
	''' <summary>
	''' Returns a new DataFile that holds only the points at aoIndexes, in that order, with the same
	''' MappingPath and SpatialReference. aoReference supplies the coverage type and the units for
	''' the sample sizes and measurements, while the values come from this file. The index count
	''' must be smaller than the point count.
	''' </summary>
	Public Function Filter(ByVal aoIndexes As ArraySegment(Of Integer), ByVal aoReference As DataFile) As DataFile
		If aoIndexes.Count >= Timestamp.Length Then Throw (New ArgumentException("Indexes must be less than the number of points in the file.", "aoIndexes"))
		If aoReference Is Nothing Then Throw (New ArgumentNullException("aoReference"))
		Dim lmMachineCategory As eMachineCategory = MachineCategory.GetValue
		Dim loTarget As New DataFile(MappingPath)
		loTarget.CoverageType.SetValue(aoReference.CoverageType.GetValue())
		loTarget.SpatialReference = SpatialReference
		loTarget.OriginalHeaders.SetValue(OriginalHeaders.GetValue)
		loTarget.MachineCategory.SetValue(lmMachineCategory)
		With loTarget
			.SampleLength.NumericInfo.InitializeUnits(aoReference.SampleLength.NumericInfo)
			.SampleLength.SetValue(SampleLength.GetValue)
			.SampleWidth.NumericInfo.InitializeUnits(aoReference.SampleWidth.NumericInfo)
			.SampleWidth.SetValue(SampleWidth.GetValue)
			.Timestamp.SetValues(Timestamp.GetValues(aoIndexes))
			'Location
			.Easting.SetValues(Easting.GetValues(aoIndexes))
			.Northing.SetValues(Northing.GetValues(aoIndexes))

			.RollerDirection.SetValues(RollerDirection.GetValues(aoIndexes))
			.CompactionMode.SetValues(CompactionMode.GetValues(aoIndexes))

			'Sensor
			.SensorID.SetValues(SensorID.GetValues(aoIndexes))
			.SensorIndex.SetValues(SensorIndex.GetValues(aoIndexes))
			.SensorOffset.SetValues(SensorOffset.GetValues(aoIndexes))

			'Meta Data
			.FileID.SetValues(FileID.GetValues(aoIndexes))
			.MachineID.SetValues(MachineID.GetValues(aoIndexes))
			.DesignName.SetValues(DesignName.GetValues(aoIndexes))
			.Heading.SetValues(Heading.GetValues(aoIndexes))

		End With
		' Each Measurements entry is a TGSingleArray and the new file has the same keys, so the
		' first two DirectCasts hold; aoReference must also hold a TGSingleArray under each key.
		For Each loDataSourceType As eDataSource In Measurements.Keys
			Dim loSource As TGSingleArray = DirectCast(Measurements(loDataSourceType), TGSingleArray)
			Dim loTarget2 As TGSingleArray = DirectCast(loTarget.Measurements(loDataSourceType), TGSingleArray)
			Dim loPrimary As TGSingleArray = DirectCast(aoReference.Measurements(loDataSourceType), TGSingleArray)
			loTarget2.NumericInfo.InitializeUnits(loPrimary.NumericInfo)
			loTarget2.SetValues(loSource.GetValues(aoIndexes))

		Next
		' Renumbers OriginalIndex so that each run of equal consecutive values gets the next
		' number from 0, while laPointIndex keeps the original value that starts each run. For
		' example, [7, 7, 9, 9, 9, 12] becomes [0, 0, 1, 1, 1, 2] with laPointIndex [7, 9, 12] and
		' liCounter 3; a value that comes back later, as in [7, 9, 7], starts a new run.
		If OriginalIndex.Length > 0I Then
			Dim laIndexes As Integer() = OriginalIndex.GetValues(aoIndexes)
			Dim liPreviousCycle As Integer = -1I
			Dim liCycleCount As Integer = -1I
			Dim laPointIndex(laIndexes.Length - 1I) As Integer
			Dim liCounter As Integer = 0I
			For liCounter2 As Integer = 0I To laIndexes.Length - 1I
				If liPreviousCycle <> laIndexes(liCounter2) Then
					liPreviousCycle = laIndexes(liCounter2)
					liCycleCount += 1I
					laPointIndex(liCounter) = liPreviousCycle
					liCounter += 1I
				End If
				laIndexes(liCounter2) = liCycleCount
			Next liCounter2
			' For AsBuilt and Passport files, recorded positions are copied once per run from the
			' original indexes, so the new RecordedEasting and RecordedNorthing line up with the
			' renumbered OriginalIndex.
			If lmMachineCategory = eMachineCategory.AsBuilt OrElse
							 lmMachineCategory = eMachineCategory.Passport Then
				Dim loPointIndexes As New ArraySegment(Of Integer)(laPointIndex, 0I, liCounter)
				loTarget.RecordedEasting.SetValues(RecordedEasting.GetValues(loPointIndexes))
				loTarget.RecordedNorthing.SetValues(RecordedNorthing.GetValues(loPointIndexes))
			End If
			loTarget.OriginalIndex.SetValues(laIndexes)

			' MaxSensorCount is copied only when OriginalIndex has values.
			loTarget.MaxSensorCount.SetValue(MaxSensorCount.GetValue)
		End If
		' The new file has no TimeSortedIndexes yet, so unless it has no points this builds its
		' time order and range.
		loTarget.CreateSortByTime()

		Return loTarget
	End Function
#End Region

#End Region


End Class
