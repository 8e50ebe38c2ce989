Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' One station equation of an alignment: stationing restarts at CurrentStation (BackStation is the
''' station it replaces, Change the jump) at InternalStation along the path. Forward jumps are kept
''' as SubRegions of their top-level region (see LandXmlReader).
''' </summary>
Public NotInheritable Class StationRegion
  Implements IKey(Of String)

  ''' <summary>
  ''' These values are the ids under which each value is stored in Properties. The getters below
  ''' read by the same ids, so adding a member needs a matching Properties.Add in the constructor.
  ''' </summary>
  Private Enum eProperty
    Name = 1
    BackStation
    CurrentStation
    InternalStation
    Change
    IsIncreasing
  End Enum

  ''' <summary>
  ''' This holds every value of the region. The getters read from it, and Read and Write load and
  ''' save it as a whole.
  ''' </summary>
  Private ReadOnly Properties As New PropertyCollection

  Public Sub New()
    Properties.Add(eProperty.Name, "Name", eDataType.String)
    Properties.Add(eProperty.BackStation, "BackStation", eDataType.Double)
    Properties.Add(eProperty.CurrentStation, "CurrentStation", eDataType.Double)
    Properties.Add(eProperty.InternalStation, "InternalStation", eDataType.Double)
    Properties.Add(eProperty.Change, "Change", eDataType.Double)
    Properties.Add(eProperty.IsIncreasing, "IsIncreasing", eDataType.Boolean)
    ' Stations are stored in meters and shown in feet or meters.
    For Each loItem In {BackStation, CurrentStation, InternalStation, Change}
      loItem.NumericInfo.InitializeUnits(eUnit.Meter, eUnit.Feet, eUnit.Meter)
    Next
    ' A new region counts as increasing until Read loads a stored value.
    IsIncreasing.SetValue(True)
    ' This generated key is replaced by the stored @Key attribute when Read runs.
    Key = ReaderUtils.CreateKey()
  End Sub

  Public Property Key As String Implements IKey(Of String).Key

  Public ReadOnly Property SubRegions As New ObservableKeyedCollection(Of String, StationRegion)

  Public ReadOnly Property Name As TGString
    Get
      Return Properties.ItemAsString(eProperty.Name)
    End Get
  End Property

  Public ReadOnly Property BackStation As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.BackStation)
    End Get
  End Property

  Public ReadOnly Property CurrentStation As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.CurrentStation)
    End Get
  End Property

  Public ReadOnly Property InternalStation As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.InternalStation)
    End Get
  End Property

  Public ReadOnly Property Change As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.Change)
    End Get
  End Property

  Public ReadOnly Property IsIncreasing As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsIncreasing)
    End Get
  End Property

  Public Sub Read(aoNavigator As XPathNavigator)
    If aoNavigator Is Nothing Then Throw New ArgumentNullException(NameOf(aoNavigator))
    ' SelectSingleNode returns Nothing when @Key is absent, so reading .Value then throws
    ' NullReferenceException.
    Key = aoNavigator.SelectSingleNode("@Key").Value
    PropertiesXmlReader.LoadData(Properties, aoNavigator)
    Dim loChildren = aoNavigator.SelectSingleNode("SubRegions")
    ' A missing SubRegions element leaves SubRegions untouched. Existing entries are not cleared
    ' first, so read children are appended.
    If loChildren IsNot Nothing Then
      For Each loChild As XPathNavigator In loChildren.SelectChildren(XPathNodeType.Element)
        Dim loRegion As New StationRegion
        ' Each child is read recursively, so sub-regions can nest to any depth.
        loRegion.Read(loChild)
        SubRegions.Add(loRegion)
      Next
    End If
  End Sub

  Public Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("StationRegion")
    aoWriter.WriteAttributeString("Key", Key)
    PropertiesXmlWriter.Write(Properties, aoWriter)
    ' SubRegions is written even when empty, which gives the same shape Read expects.
    aoWriter.WriteStartElement("SubRegions")
    For Each loRegion In SubRegions
      loRegion.Write(aoWriter)
    Next
    ' This first call closes SubRegions and the next closes StationRegion, so their order must
    ' match the starts above.
    aoWriter.WriteEndElement()
    aoWriter.WriteEndElement()
  End Sub

End Class
