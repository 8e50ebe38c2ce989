' Supplies a factory that picks a file reader by data-file type, plus thin typed wrappers over
' integer, byte and array fields that turn the stored raw number into an enum value and then into
' display text. Each scalar wrapper keeps its value in the inherited InternalValue; GetValue casts
' it to the enum, and the instance ToString passes that result to a shared ToString holding the
' text mapping. The array wrappers cast one indexed element the same way and reuse the scalar
' class's shared ToString, so each enum's text is defined in a single place. Text comes from
' localized resource strings or from inline literals.
Imports LORDATIX
Imports LORDATIX.FileSourceReader

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports LORDATIX.Common.Core
Imports LORDATIX.Common.Strings
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports Norrilia.Languages.Strings
Imports Norrilia.Readers.C

''' <summary>
''' Maps a DataFileType to a concrete FileSourceReader, so callers depend only on the
''' IDataFileReaderFactory interface.
''' </summary>
Public Class DataFileReaderFactory
    Implements IDataFileReaderFactory

    ''' <summary>
    ''' The lookup tables and mapping path are handed to the new reader unchanged; a fresh reader is
    ''' built on every call.
    ''' </summary>
    Public Function CreateReader(lookupTables As LookupTables, mappingPath As String, dataFileType As DataFileType) As FileSourceReader Implements IDataFileReaderFactory.CreateReader
        Select Case dataFileType
            Case DataFileType.TaggedData
                Return New TaggedDataReader(lookupTables, mappingPath)
            ' Every type other than TaggedData yields Nothing rather than an exception, so callers
            ' must test the result before reading.
            Case Else
                Return Nothing
        End Select
    End Function
End Class

''' <summary>
''' Wraps a material-type code; it can be built from a raw field ID and name, or directly from an
''' enum value.
''' </summary>
Public NotInheritable Class MaterialType
    Inherits TGInt32
    Friend Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub


    ''' <summary>
    ''' Builds a detached value with field ID 0 and an empty name, then stores the enum as the raw
    ''' value, for cases where no file field backs it.
    ''' </summary>
    Public Sub New(ByVal aiType As eMaterialType)
        Me.New(0, String.Empty)
        InternalValue = aiType
    End Sub

    Public Function GetValue() As eMaterialType
        Return InternalValue
    End Function

    ''' <summary>
    ''' Formats through the shared overload so both entry points share one mapping.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    Public Overloads Shared Function ToString(ByVal Value As eMaterialType) As String
        Select Case Value
            Case eMaterialType.Asphalt
                Return MaterialTypeAsphalt
            Case eMaterialType.Soil
                Return MaterialTypeSoil
            ' Unmapped values return Nothing rather than an empty string, so callers that
            ' concatenate or measure the text must allow for it.
            Case Else
                Return Nothing
        End Select

    End Function
End Class


''' <summary>
''' Exposes only the enum cast; it has no text mapping and is visible only within this assembly.
''' </summary>
Friend NotInheritable Class ICMVType
    Inherits TGInt32
    Friend Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Function GetValue() As eICMVType
        Return InternalValue
    End Function
End Class


'''' <summary>Mapping coordinate system</summary>
Public NotInheritable Class CoordinateSystem
    Inherits TGInt32
    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' Casts the stored integer to the enum; no range check is made, so an undefined number passes
    ''' through and is handled by ToString.
    ''' </summary>
    Public Function GetValue() As eCoordinateSystem
        Return InternalValue
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    ''' <summary>
    ''' Unknown has its own display text, while any number outside the listed members gives an empty
    ''' string, so the two cases stay distinct.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As eCoordinateSystem) As String
        Select Case Value
            Case eCoordinateSystem.GPS
                Return LocationGPS
            Case eCoordinateSystem.StatePlane
                Return LocationStatePlane
            Case eCoordinateSystem.UTM
                Return LocationUTM
            Case eCoordinateSystem.MN
                Return LocationMN
            Case eCoordinateSystem.OregonCRS
                Return LocationOregonCRS
            Case eCoordinateSystem.Unknown
                Return CoordinateSystemUnknown
            Case Else
                Return String.Empty
        End Select

    End Function
End Class

''' <summary>Mapping hemisphere</summary>
Public NotInheritable Class HemisphereType
    Inherits TGInt32
    Friend Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' Same detached construction as MaterialType: ID 0, empty name, then the enum stored as the
    ''' raw value.
    ''' </summary>
    Public Sub New(ByVal aiType As eHemisphere)
        Me.New(0, String.Empty)
        InternalValue = aiType
    End Sub

    Public Function GetValue() As eHemisphere
        Return InternalValue
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    ''' <summary>
    ''' Only the two hemispheres have text; any other stored number gives an empty string.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As eHemisphere) As String
        Select Case Value
            Case eHemisphere.North
                Return HemisphereNorth
            Case eHemisphere.South
                Return HemisphereSouth
            Case Else
                Return String.Empty
        End Select

    End Function
End Class

''' <summary>
''' Wraps a single coverage choice; CoverageTypeArray reuses its shared ToString for per-element
''' text.
''' </summary>
Public NotInheritable Class CoverageType

    Inherits TGInt32

    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Function GetValue() As eCoverageType
        Return InternalValue
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    ''' <summary>
    ''' Values outside the four listed coverage kinds give an empty string.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As eCoverageType) As String
        Select Case Value
            Case eCoverageType.RawData
                Return RawData
            Case eCoverageType.AllPasses
                Return AllPasses
            Case eCoverageType.FinalCoverage
                Return FinalCoverage
            Case eCoverageType.IndividualPasses
                Return IndividualPasses
            Case Else
                Return String.Empty
        End Select

    End Function
End Class


''' <summary>
''' Holds a series of coverage codes and presents each element as a CoverageType enum value.
''' </summary>
Public NotInheritable Class CoverageTypeArray
    Inherits TGInt32Array

    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' Shadows hides the base GetValue only when called through this type; a call through a
    ''' TGInt32Array reference still returns the base result without the cast.
    ''' </summary>
    Public Shadows Function GetValue(ByVal Index As Integer) As eCoverageType
        Return CType(MyBase.GetValue(Index), eCoverageType)
    End Function

    ''' <summary>
    ''' For example an element holding the AllPasses code returns the AllPasses resource text, as
    ''' CoverageType.ToString would for a single value.
    ''' </summary>
    Public Shadows Function ToString(ByVal Index As Integer) As String
        Return CoverageType.ToString(GetValue(Index))
    End Function
End Class

''' <summary>
''' Wraps the data source that a map or filter shows, raises change notification on set, and lists
''' the members of the two ICMV families.
''' </summary>
Public NotInheritable Class DataSourceType
    Inherits TGInt32

    ''' <summary>
    ''' Built once when the type is first used; the read-only wrapper stops callers from adding or
    ''' removing members, so it can serve as a fixed membership list for the seventeen plain ICMV
    ''' sources.
    ''' </summary>
    Public Shared ReadOnly Property IcmvSources As ReadOnlyCollection(Of eDataSource) = New ReadOnlyCollection(Of eDataSource)(New Collection(Of eDataSource) From {
        eDataSource.BomagIcmv,
        eDataSource.CatIcmv,
        eDataSource.CcvIcmv,
        eDataSource.DynapacIcmv,
        eDataSource.DynapacEvib1Icmv,
        eDataSource.DynapacEvib2Icmv,
        eDataSource.EconomizerIcmv,
        eDataSource.EdvIcmv,
        eDataSource.EvibIcmv,
        eDataSource.HmvIcmv,
        eDataSource.LeicaIcmv,
        eDataSource.MciIcmv,
        eDataSource.MdpIcmv,
        eDataSource.TopconIcmv,
        eDataSource.TrimbleIcmv,
        eDataSource.VolkelIcmv,
        eDataSource.VolvoIcmv
    })

    ''' <summary>
    ''' The seventeen percent-change counterparts of the plain ICMV list, also fixed at type
    ''' initialization.
    ''' </summary>
    Public Shared ReadOnly Property IcmvPercentChangeSources As ReadOnlyCollection(Of eDataSource) = New ReadOnlyCollection(Of eDataSource)(New Collection(Of eDataSource) From {
        eDataSource.BomagIcmvChange,
        eDataSource.CatIcmvChange,
        eDataSource.CcvIcmvChange,
        eDataSource.DynapacIcmvChange,
        eDataSource.DynapacEvib1IcmvChange,
        eDataSource.DynapacEvib2IcmvChange,
        eDataSource.EconomizerIcmvChange,
        eDataSource.EdvIcmvChange,
        eDataSource.EvibIcmvChange,
        eDataSource.HmvIcmvChange,
        eDataSource.LeicaIcmvChange,
        eDataSource.MciIcmvChange,
        eDataSource.MdpIcmvChange,
        eDataSource.VolkelIcmvChange,
        eDataSource.TopconIcmvChange,
        eDataSource.TrimbleIcmvChange,
        eDataSource.VolvoIcmvChange
    })

    Public Function GetValue() As eDataSource
        Return InternalValue
    End Function

    ''' <summary>
    ''' The comparison keeps OnPropertyChanged from firing when the same value is set again, so
    ''' listeners only react to real changes.
    ''' </summary>
    Public Sub SetValue(aoValue As eDataSource)
        If InternalValue <> aoValue Then
            InternalValue = aoValue
            OnPropertyChanged()
        End If
    End Sub

    ''' <summary>
    ''' Compares the stored value with another property's current value; a missing comparison object
    ''' raises ArgumentNullException instead of returning False.
    ''' </summary>
    Public Function ValueMatches(aoComparison As ValueProperty(Of eDataSource)) As Boolean
        If aoComparison Is Nothing Then
            Throw New ArgumentNullException(NameOf(aoComparison))
        Else
            Return InternalValue = aoComparison.GetValue
        End If
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    ''' <summary>
    ''' Mixes localized resource strings with fixed English literals; any source not listed,
    ''' including future enum members, shows as Other.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As eDataSource) As String
        Select Case Value
            Case eDataSource.AirVoids
                Return "Air voids"
            Case eDataSource.Amplitude
                Return MapAmplitude
            Case eDataSource.Frequency
                Return MapFrequency
            Case eDataSource.ImpactsPerFoot
                Return ImpactsPerFoot
            Case eDataSource.PassNumber
                Return MapPassCount
            Case eDataSource.RollerSpeed
                Return MapRollerSpeed
            Case eDataSource.SurfaceTemperature
                Return MapSurfaceTemperature
            Case eDataSource.TemperatureChange
                Return "Temperature change"
            Case eDataSource.FilterDesignName
                Return FilterDesignName
            Case eDataSource.Dielectric
                Return "Dielectric"
            Case eDataSource.DensityVsGmm
                Return "Density, % of Gmm"
            Case eDataSource.DielectricHeight
                Return "Dielectric Height"
            Case eDataSource.DielectricQuality
                Return "Dielectric Quality"
            Case eDataSource.FilterImportedFileName
                Return FilterImportedFileName
            Case eDataSource.FilterMachineID
                Return FilterMachineID
            Case eDataSource.CompactionMode
                Return Norrilia.Languages.Strings.CompactionMode
            Case eDataSource.RollerDirection
                Return Norrilia.Languages.Strings.RollerDirection
            Case eDataSource.SensorNumber
                Return "Sensor ID"
            Case eDataSource.SensorOffset
                Return "Sensor offset"
            Case eDataSource.SensorLocation
                Return SensorLocation

            '' ICMV
            Case eDataSource.BomagIcmv
                Return "BOMAG CMV"
            Case eDataSource.CatIcmv
                Return "Caterpillar CMV"
            Case eDataSource.CcvIcmv
                Return "CCV"
            Case eDataSource.DynapacIcmv
                Return "Dynapac CMV"
            Case eDataSource.DynapacEvib1Icmv
                Return "Dynapac E-VIB1"
            Case eDataSource.DynapacEvib2Icmv
                Return "Dynapac E-VIB2"
            Case eDataSource.EconomizerIcmv
                Return "ECONOMIZER"
            Case eDataSource.EdvIcmv
                Return "EDV"
            Case eDataSource.EvibIcmv
                Return "EVIB"
            Case eDataSource.HmvIcmv
                Return "HMV"
            Case eDataSource.LeicaIcmv
                Return "Leica CMV"
            Case eDataSource.MciIcmv
                Return "MCI"
            Case eDataSource.MdpIcmv
                Return "MDP"
            Case eDataSource.TopconIcmv
                Return "Topcon CMV"
            Case eDataSource.TrimbleIcmv
                Return "Trimble CMV"
            Case eDataSource.VolkelIcmv
                Return "Völkel CMV"
            Case eDataSource.VolvoIcmv
                Return "Volvo CMV"

            '' ICMV % CHANGE
            Case eDataSource.CatIcmvChange
                Return "Caterpillar CMV change"
            Case eDataSource.CcvIcmvChange
                Return "CCV change"
            Case eDataSource.DynapacIcmvChange
                Return "Dynapac CMV change"
            Case eDataSource.DynapacEvib1IcmvChange
                Return "Dynapac E-VIB1 change"
            Case eDataSource.DynapacEvib2IcmvChange
                Return "Dynapac E-VIB2 change"
            Case eDataSource.EconomizerIcmvChange
                Return "ECONOMIZER change"
            Case eDataSource.EdvIcmvChange
                Return "EDV change"
            Case eDataSource.EvibIcmvChange
                Return "EVIB change"
            Case eDataSource.HmvIcmvChange
                Return "HMV change"
            Case eDataSource.LeicaIcmvChange
                Return "Leica CMV change"
            Case eDataSource.MciIcmvChange
                Return "MCI change"
            Case eDataSource.MdpIcmvChange
                Return "MDP change"
            Case eDataSource.TopconIcmvChange
                Return "Topcon CMV change"
            Case eDataSource.TrimbleIcmvChange
                Return "Trimble CMV change"
            Case eDataSource.VolvoIcmvChange
                Return "Volvo CMV change"
            Case eDataSource.VolkelIcmvChange
                Return "Völkel CMV change"

            ' This branch gives every unmatched value a non-empty label, unlike the wrappers above
            ' that return an empty string.
            Case Else
                Return "Other"
        End Select
    End Function
End Class

''' <summary>Machine identification (BOMAG, Sakai, Caterpillar, Trimble)</summary>
Public NotInheritable Class MachineType
    Inherits TGInt32
    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Function GetValue() As eMachineType
        Return InternalValue
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue)
    End Function

    Public Overloads Shared Function ToString(ByVal Value As eMachineType) As String
        Select Case Value
            Case eMachineType.Bomag
                Return MachineBomag
            Case eMachineType.Sakai
                Return MachineSakai
            Case eMachineType.Caterpillar
                Return MachineCaterpillar
            Case eMachineType.Trimble
                Return MachineTrimble
            Case eMachineType.Hamm
                Return MachineHAMM
            Case eMachineType.Telvorix
                Return MachineTELVORIX
            Case eMachineType.Ames
                Return MachineAmes
            Case eMachineType.Volvo
                Return MachineVolvo
            Case eMachineType.Dynapac
                Return MachineDynapac
            Case eMachineType.Topcon
                Return MachineTopcon
            Case Else
                Return String.Empty
        End Select
    End Function
End Class


Public NotInheritable Class MachineCategory
    Inherits TGInt32
    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' The cast is explicit here, while most of the other wrappers return InternalValue without
    ''' one.
    ''' </summary>
    Public Function GetValue() As eMachineCategory
        Return CType(Me.InternalValue, eMachineCategory)
    End Function


    ''' <summary>
    ''' Because this overrides Object.ToString, the category text is also produced when the object
    ''' is formatted through a base-typed reference.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(Me.GetValue)
    End Function


    ''' <summary>
    ''' Categories outside the five listed give an empty string.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal aiValue As eMachineCategory) As String
        Select Case aiValue
            Case eMachineCategory.Compactor
                Return "Compactor"
            Case eMachineCategory.InertialProfiler
                Return "Inertial Profiler"
            Case eMachineCategory.LaserTestRoller
                Return "Laser Test Roller"
            Case eMachineCategory.ThermalProfiler
                Return "Thermal Profiler"
            Case eMachineCategory.DielectricProfiler
                Return "Dielectric Profiler"
            Case Else
                Return String.Empty
        End Select

    End Function

End Class

#Region "   Arrays   "

''' <summary>
''' Stores compaction modes as bytes, with a mapping folder passed through to the byte-array base.
''' </summary>
Public NotInheritable Class CompactionModeArray
    Inherits TGByteArray

    Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aMappingFolder As String)
        MyBase.New(aiID, asName, aMappingFolder)
    End Sub

    ''' <summary>
    ''' Each byte element is cast straight to the enum, with no check that it names a defined mode.
    ''' </summary>
    Public Shadows Function GetValue(ByVal Index As Integer) As eCompactionMode
        Return CType(MyBase.GetValue(Index), eCompactionMode)
    End Function

    ''' <summary>
    ''' Defers to CompactionMode's shared ToString, so unknown bytes show the Unknown text rather
    ''' than an empty string.
    ''' </summary>
    Public Shadows Function ToString(ByVal Index As Integer) As String
        Return CompactionMode.ToString(GetValue(Index))
    End Function
End Class

Public NotInheritable Class RollerDirectionArray
    Inherits TGByteArray

    Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aMappingFolder As String)
        MyBase.New(aiID, asName, aMappingFolder)
    End Sub

    Public Shadows Function GetValue(ByVal Index As Integer) As eRollerDirection
        Return CType(MyBase.GetValue(Index), eRollerDirection)
    End Function

    ''' <summary>
    ''' Same pattern as CompactionModeArray: cast the byte element, then reuse RollerDirection's
    ''' shared mapping.
    ''' </summary>
    Public Shadows Function ToString(ByVal Index As Integer) As String
        Return RollerDirection.ToString(Me.GetValue(Index))
    End Function
End Class

#End Region

#Region "   Enum Fields   "

''' <summary>
''' Wraps one compaction-mode byte, either read from a field by ID and name or built from an enum
''' value.
''' </summary>
Public NotInheritable Class CompactionMode
    Inherits TGByte
    Public Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' The enum is narrowed to a byte for storage, so its values must fit in a byte.
    ''' </summary>
    Public Sub New(ByVal aiID As Integer, ByVal aiValue As eCompactionMode)
        MyBase.New(aiID, String.Empty)
        InternalValue = CByte(aiValue)
    End Sub

    Public Function GetValue() As eCompactionMode
        Return CType(Me.InternalValue, eCompactionMode)
    End Function

    ''' <summary>
    ''' Turns a numeric text code into a mode; CInt raises an exception on empty or non-numeric
    ''' text, so callers must supply a number.
    ''' </summary>
    Public Shared Shadows Function Parse(ByVal Value As String) As eCompactionMode
        ' Each case accepts both the enum's own number and a raw file code, so a field that stores
        ' either form maps to the same mode; for example text "2" gives Oscillation.
        Select Case CInt(Value)
            Case CInt(eCompactionMode.Vibratory), 1
                Return eCompactionMode.Vibratory
            Case CInt(eCompactionMode.Oscillation), 2
                Return eCompactionMode.Oscillation
            Case 3, 4 ' "Static Fast", "Static Slow"
                Return eCompactionMode.Static
            ' Any other number, including 0 unless the enum defines it otherwise, becomes Unknown
            ' rather than failing.
            Case Else
                Return eCompactionMode.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Converting to Byte makes the call resolve to the shared Byte overload below rather than to
    ''' this instance method.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(CByte(Me.GetValue))
    End Function

    ''' <summary>
    ''' The byte is compared with the enum members; any byte not matching Oscillation, Static or
    ''' Vibratory falls to the Unknown text.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As Byte) As String
        Select Case Value
            Case eCompactionMode.Oscillation
                Return CompactionModeOscillation
            Case eCompactionMode.Static
                Return CompactionModeStatic
            Case eCompactionMode.Vibratory
                Return CompactionModeVibratory
            Case Else
                Return CompactionModeUnknown
        End Select
    End Function
End Class


''' <summary>
''' Wraps one roller-direction byte; it can only be built from an enum value, and the name is left
''' empty.
''' </summary>
Public NotInheritable Class RollerDirection
    Inherits TGByte
    ''' <summary>
    ''' The enum is narrowed to a byte for storage, matching the byte-typed base.
    ''' </summary>
    Public Sub New(ByVal aiID As Integer, ByVal aiValue As eRollerDirection)
        MyBase.New(aiID, String.Empty)
        InternalValue = CByte(aiValue)
    End Sub

    Public Function GetValue() As eRollerDirection
        Return CType(Me.InternalValue, eRollerDirection)
    End Function


    Public Overrides Function ToString() As String
        Return ToString(CByte(Me.GetValue))
    End Function


    ''' <summary>
    ''' Neutral, Forward and Reverse have their own text; every other byte shows the Unknown
    ''' direction text instead of an empty string.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal Value As Byte) As String
        Select Case Value
            Case eRollerDirection.Neutral
                Return DirectionNeutral
            Case eRollerDirection.Forward
                Return DirectionForward
            Case eRollerDirection.Reverse
                Return DirectionReverse
            Case Else
                Return DirectionUnknown
        End Select
    End Function
End Class

#End Region
