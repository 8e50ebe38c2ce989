' Keeps the settings of one machine analysis as typed entries in a property collection indexed by
' the eProperty ids, plus a Specification and a key. The constructor registers the entries with
' notifications off, sets unit defaults and a minimum paver stop, then turns notifications on and
' validates. Only after that does it subscribe to changes, so setup is never forwarded. Afterwards
' a change to any listed setting recomputes IsValid and is passed on through the typed
' PropertyChanged event. Read loads from XML and revalidates, Write emits an Analysis element, and
' SetUnitSystem converts the two lengths.
Option Explicit On
Option Strict On

Imports LORDATIX
Imports LORDATIX.Properties
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports Norrilia.Readers

Public NotInheritable Class MachineAnalysisSettings
  Implements IDisposable, ITypedNotifyPropertyChanged(Of MachineAnalysisSettings)

#Region "Events"
  ''' <summary>
  ''' Raised with this settings object as sender and the collection's own event args, so
  ''' PropertyName is the entry's name.
  ''' </summary>
  Public Shadows Event PropertyChanged As GenericEventHandler(Of MachineAnalysisSettings, PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of MachineAnalysisSettings).PropertyChanged
#End Region

#Region "Enums"
  ''' <summary>
  ''' Each value is the id under which the constructor adds the property of that name and its getter
  ''' reads it. IsValid is 18 even though it is listed after IncludeSublots (19).
  ''' </summary>
  Private Enum eProperty
    Radius = 4
    IncludeSVG = 6
    LinearBaselength = 10
    MinPaverStop = 12
    RemovePaverStops = 15
    Measurements = 16
    Coverages = 17
    IncludeSublots = 19
    IsValid = 18
    SublotLength = 20
    FilterGroupKey = 21
  End Enum
#End Region

#Region "Properties"
  ''' <summary>
  ''' The single store for every setting except Specification and Key; each getter reads its entry
  ''' by id, so each id a getter uses needs a matching Add in the constructor.
  ''' </summary>
  Private ReadOnly Property Properties As PropertyCollection
  Private disposedValue As Boolean

  '><Property 'Coverages': Norrilia | Common>
  Public ReadOnly Property Coverages As CoverageTypeArray
    Get
      Return CType(Properties.Item(eProperty.Coverages), CoverageTypeArray)
    End Get
  End Property

  '><Property 'Measurements': Norrilia | Common>
  Public ReadOnly Property Measurements As MeasurementArray
    Get
      Return CType(Properties.Item(eProperty.Measurements), MeasurementArray)
    End Get
  End Property

  '><Property 'Radius': Norrilia | Common>
  Public ReadOnly Property Radius As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.Radius)
    End Get
  End Property

  '><Property 'IncludeSublots': Norrilia | Common>
  Public ReadOnly Property IncludeSublots As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IncludeSublots)
    End Get
  End Property

  '><Property 'IncludeSVG': Norrilia | Common>
  Public ReadOnly Property IncludeSVG As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IncludeSVG)
    End Get
  End Property

  '><Property 'RemovePaverStops': Norrilia | Common>
  Public ReadOnly Property RemovePaverStops As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.RemovePaverStops)
    End Get
  End Property

  '><Property 'Specification': Norrilia | Common>
  Public ReadOnly Property Specification As Specification

  '><Property 'MinPaverStop': Norrilia | Common>
  Public ReadOnly Property MinPaverStop As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.MinPaverStop)
    End Get
  End Property

  '><Property 'SublotLength': Norrilia | Common>
  Public ReadOnly Property SublotLength As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.SublotLength)
    End Get
  End Property

  '><Property 'FilterGroupKey': Norrilia | Common>
  Public ReadOnly Property FilterGroupKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.FilterGroupKey)
    End Get
  End Property

  '><Property 'IsValid': Norrilia | Common>
  Public ReadOnly Property IsValid As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsValid)
    End Get
  End Property

  '><Property 'Key': Norrilia | Common>
  Private msKey As String
  ''' <summary>
  ''' Assigned once in the constructor. Write emits it as an attribute, while Read loads only the
  ''' property collection and the Spec node, so a loaded instance keeps the key made at
  ''' construction.
  ''' </summary>
  Public Property Key As String
    Get
      Return msKey
    End Get
    Private Set(value As String)
      msKey = value
    End Set
  End Property
#End Region

#Region "Methods"
  Friend Sub New()
    Key = Norrilia.Readers.ReaderUtils.CreateKey()
    Properties = New PropertyCollection()
    ' Entries are added and defaulted without raising change notifications; the handler is not
    ' attached yet in any case.
    Properties.AllowNotifications = False
    Properties.Add(eProperty.Radius, "Radius", eDataType.Single)
    Properties.Add(eProperty.IncludeSVG, "IncludeSVG", eDataType.Boolean)
    Properties.Add(eProperty.MinPaverStop, "MinPaverStop", eDataType.Int32)
    Properties.Add(eProperty.RemovePaverStops, "RemovePaverStops", eDataType.Boolean)
    Properties.Add(New MeasurementArray(eProperty.Measurements, "Measurements"))
    Properties.Add(New CoverageTypeArray(eProperty.Coverages, "Coverages"))
    Properties.Add(eProperty.IncludeSublots, "IncludeSublots", eDataType.Boolean)
    Properties.Add(eProperty.IsValid, "IsValid", eDataType.Boolean)
    Properties.Add(eProperty.SublotLength, "SublotLength", eDataType.Single)
    Properties.Add(eProperty.FilterGroupKey, "FilterGroupKey", eDataType.String)
    ' Lengths start in the unit system of the options; SetUnitSystem moves them to the project's location unit.
    SublotLength.NumericInfo.InitializeUnits(Workspace.Options.UseMetric, LORDATIX.Units.eUnit.Feet, LORDATIX.Units.eUnit.Meter)
    Radius.NumericInfo.InitializeUnits(Workspace.Options.UseMetric, LORDATIX.Units.eUnit.Feet, LORDATIX.Units.eUnit.Meter)
    ' Paver stops of a minute or more, the lowest the analysis setup offers (1 to 60).
    MinPaverStop.SetValue(1)
    ' Assigned through the backing field because the property has no setter.
    _Specification = New Specification()
    ' Validate runs with notifications on, so IsValid gets its first value here, before the
    ' handler below is attached, so that value is not forwarded.
    Properties.AllowNotifications = True
    Validate()
    AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
  End Sub

  Private Sub Properties_PropertyChanged(sender As LORDATIX.Properties.PropertyBase, e As ComponentModel.PropertyChangedEventArgs)
    Select Case e.PropertyName
      ' SublotLength is matched by a literal name, the others by the entry's Name. FilterGroupKey
      ' is not listed, so changing it neither revalidates nor raises an event here. For example,
      ' clearing Coverages runs Validate, which sets IsValid; if that raises its own change, it
      ' arrives under the IsValid case, is forwarded without revalidating, and so does not loop.
      Case MinPaverStop.Name, Radius.Name, RemovePaverStops.Name, IncludeSVG.Name, Coverages.Name, Measurements.Name, IncludeSublots.Name, "SublotLength"
        Validate()
        RaiseEvent PropertyChanged(Me, e)
      Case IsValid.Name
        RaiseEvent PropertyChanged(Me, e)
    End Select
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
  Private Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        Properties.Clear()
      End If
    End If
    disposedValue = True
  End Sub

  ''' <summary>
  ''' A Nothing navigator leaves every setting unchanged. The Spec node is selected relative to the
  ''' given node, and Validate runs afterwards because loaded values can change validity.
  ''' </summary>
  Friend Sub Read(aoNavigator As XPathNavigator)
    If aoNavigator IsNot Nothing Then
      PropertiesXmlReader.LoadData(Properties, aoNavigator)
      Specification.Read(aoNavigator.SelectSingleNode("Spec"))
      Validate()
    End If
  End Sub

  ''' <summary>
  ''' Produces an Analysis element with Version "2" and Key attributes, with the property entries
  ''' and then the specification nested inside it.
  ''' </summary>
  Friend Sub Write(aoWriter As System.Xml.XmlWriter)
    aoWriter.WriteStartElement("Analysis")
    aoWriter.WriteAttributeString("Version", "2")
    aoWriter.WriteAttributeString("Key", Key)

    PropertiesXmlWriter.Write(Properties, aoWriter)
    Specification.Write(aoWriter)

    aoWriter.WriteEndElement()
  End Sub

  ''' <summary>
  ''' Only SublotLength and Radius take the project's location unit; the other numeric settings keep
  ''' their values untouched.
  ''' </summary>
  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    SublotLength.SetUnit(aoUnits.LocationUnit, True)
    Radius.SetUnit(aoUnits.LocationUnit, True)
    Specification.SetUnitSystem(aoUnits)
  End Sub

  ''' <summary>
  ''' Do ... Loop While False runs exactly once, with Exit Do as the single way out. Valid means at
  ''' least one coverage, at least one measurement, and, only when IncludeSublots is set,
  ''' SublotLength &gt; 0. Example: 2 coverages, 1 measurement, IncludeSublots True and SublotLength
  ''' 0 gives False. The same values with IncludeSublots False give True.
  ''' </summary>
  Private Sub Validate()
    Dim bIsValid As Boolean

    Do
      bIsValid = True

      If bIsValid Then
        bIsValid = Coverages.Length > 0
      End If

      If bIsValid Then
        bIsValid = Measurements.Length > 0
      End If

      If bIsValid AndAlso IncludeSublots.GetValue Then
        bIsValid = SublotLength.GetValue > 0.0
      End If

      Exit Do
    Loop While False

    IsValid.SetValue(bIsValid)
  End Sub
#End Region

End Class
