' Models one alignment: a set of line geometries keyed by line key, plus a tree of station regions
' that maps station values to positions along the line and back. Read and Write round-trip the
' alignment through a GeometryFeature XML element. Both station conversions measure distance along
' the line relative to the InternalStation of the first root region. Name changes reach listeners
' through PropertyChanged. When exactly one line is read, that line's location changes are relayed
' as ObjectChanged, which AlignmentFile passes on as DrawingChanged.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.Geometry
Imports LORDATIX.Properties
Imports LORDATIX.Collections
Imports Norrilia.Readers
Imports System.Xml
Imports System.Xml.XPath
Imports System.ComponentModel

Public NotInheritable Class Alignment
    Implements IKey(Of String), INotifyPropertyChanged
#Region " Class level declarations "
    ''' <summary>
    ''' Backing field for Key. It is kept outside Properties, so Write emits it as the Key attribute
    ''' and Read restores it from that attribute, replacing the key the constructor created.
    ''' </summary>
    Private msKey As String
    Private ReadOnly moGeometryCollection As Dictionary(Of String, Line)
    Private ReadOnly Property Properties As PropertyCollection
    Private Enum eProperty
        LineColor = 1
        LineWidth
        Name
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
    ''' <summary>
    ''' Raised with this alignment's key and the key of the line whose location changed.
    ''' </summary>
    Friend Event ObjectChanged(ByVal asFeatureKey As String, ByVal asObjectKey As String)
    Public ReadOnly Property StationRegions As ObservableKeyedCollection(Of String, StationRegion)
    Public Sub New()
        Properties = New PropertyCollection()
        Properties.Add(eProperty.LineColor, eDataType.Color)
        Properties.Add(eProperty.LineWidth, eDataType.Single)
        Properties.Add(eProperty.Name, NameOf(Name), eDataType.String)

        Key = ReaderUtils.CreateKey()
        moGeometryCollection = New Dictionary(Of String, Line)
        _StationRegions = New ObservableKeyedCollection(Of String, StationRegion)
        StationRegions.AllowNotifications = False 'columns won't need notification
        AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
    End Sub

    ''' <summary>
    ''' Loads a GeometryFeature element in the shape Write produces. The Key attribute and the
    ''' GeometryCollection child must exist, because the call chained onto SelectSingleNode needs a
    ''' node. StationEquations may be absent. Lines and regions are appended to any that are already
    ''' held.
    ''' </summary>
    Friend Sub Read(ByVal aoXML As XPathNavigator)
        Dim loLine As Line = Nothing
        PropertiesXmlReader.LoadData(Properties, aoXML)
        Key = aoXML.SelectSingleNode("@Key").Value
        For Each loElement As XPathNavigator In aoXML.SelectSingleNode("GeometryCollection").SelectChildren(XPathNodeType.Element)
            loLine = New Line()
            loLine.Read(loElement)
            GeometryCollection.Add(loLine.Key, loLine)
        Next
        ' The handler is attached only when the dictionary holds exactly one line; in that case
        ' loLine is the line that was just read.
        If GeometryCollection.Count = 1 Then AddHandler loLine.LocationChanged, AddressOf Line_LocationChanged

        Dim loChildElement As XPathNavigator = aoXML.SelectSingleNode("StationEquations")
        If loChildElement IsNot Nothing Then
            Dim loStationRegion As StationRegion
            For Each loElement As XPathNavigator In loChildElement.SelectChildren(XPathNodeType.Element)
                loStationRegion = New StationRegion
                loStationRegion.Read(loElement)
                StationRegions.Add(loStationRegion)
            Next
        End If
    End Sub

    Friend Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("GeometryFeature")
        aoWriter.WriteAttributeString("Key", Key)

        PropertiesXmlWriter.Write(Properties, aoWriter)

        aoWriter.WriteStartElement("GeometryCollection")
        For Each loItem As Line In GeometryCollection.Values
            loItem.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()

        aoWriter.WriteStartElement("StationEquations")
        For Each loStationRegion As StationRegion In StationRegions
            loStationRegion.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()

        aoWriter.WriteEndElement()
    End Sub

    Private Sub Line_LocationChanged(ByVal asKey As String)
        RaiseEvent ObjectChanged(Key, asKey)
    End Sub

    ''' <summary>
    ''' Flattens the region tree one level deep: each root region is followed immediately by its own
    ''' sub-regions, in collection order. FindStation depends on this order when it walks the
    ''' regions.
    ''' </summary>
    Public Function CollectAllRegions() As Collection(Of StationRegion)
        Dim loCollection As New Collection(Of StationRegion)
        For Each loRootRegion In StationRegions
            loCollection.Add(loRootRegion)
            For Each loSubRegion In loRootRegion.SubRegions
                loCollection.Add(loSubRegion)
            Next
        Next
        Return loCollection
    End Function

    ''' <summary>
    ''' Returns a NaN point when the alignment does not hold exactly one line, or when the station
    ''' lies before the chosen region's start. Example: an increasing region with CurrentStation 100
    ''' and InternalStation 250, a first root InternalStation of 0 and station 130 gives 30 + 250 =
    ''' 280 along the line.
    ''' </summary>
    Public Function FindCoordinates(ByVal aoRegion As StationRegion, ByVal afStation As Double) As PointD
        If aoRegion Is Nothing Then Throw New ArgumentNullException(NameOf(aoRegion))
        If GeometryCollection.Count <> 1 Then Return New PointD(Double.NaN, Double.NaN)

        'find which child region contains the station value
        Dim loRegion As StationRegion = aoRegion
        ' Keeps the last child whose CurrentStation is at or below the station and stops at the
        ' first child above it. When no child qualifies, aoRegion itself is used.
        For Each loChild As StationRegion In aoRegion.SubRegions
            If afStation < loChild.CurrentStation.GetValue Then Exit For
            loRegion = loChild
        Next

        'find the distance along the current station line segment
        Dim lfDistance As Double
        ' A decreasing region counts stations downward, so CurrentStation 500 and station 470 also
        ' give a distance of 30.
        If loRegion.IsIncreasing.GetValue Then
            lfDistance = afStation - loRegion.CurrentStation.GetValue
        Else
            lfDistance = loRegion.CurrentStation.GetValue - afStation
        End If

        'return nan if outside region
        If lfDistance < 0 Then Return New PointD(Double.NaN, Double.NaN)

        'find distance on alignment from start of whole alignment to point on 
        'alignment for the specified region and station
        lfDistance += loRegion.InternalStation.GetValue - StationRegions.First.InternalStation.GetValue

        'get easthings, northings
        Dim loEs As Double() = GeometryCollection.First.Value.ActualEastings.GetValues()
        Dim loNs As Double() = GeometryCollection.First.Value.ActualNorthings.GetValues()
        Return GeometryUtils.CoordinateOnPath(New ArrayCoordinateSequenceDouble(loEs, loNs), lfDistance, 0).Point
    End Function

    ''' <summary>
    ''' Works in the reverse direction to FindCoordinates. Note the parameter order: northing comes
    ''' before easting, but DistanceOnPath receives easting first. The path distance on the first
    ''' line is converted into a station of the covering region. NaN is returned only when there are
    ''' no regions.
    ''' </summary>
    Public Function FindStation(ByVal afNorthing As Double, ByVal afEasting As Double) As Double
        If StationRegions.Count < 1 Then
            Return Double.NaN
        End If

        Dim loFirstLine As KeyValuePair(Of String, Line) = GeometryCollection.First
        Dim lafEastings() As Double = loFirstLine.Value.ActualEastings.GetValues
        Dim lafNorthings() As Double = loFirstLine.Value.ActualNorthings.GetValues
        Dim lfPathDist As Double = GeometryUtils.DistanceOnPath(lafEastings, lafNorthings, afEasting, afNorthing)
        Dim loCurrentRegion As StationRegion = Nothing
        Dim lfStartInternal As Double = StationRegions.First.InternalStation.GetValue
        ' Selects the last region, in CollectAllRegions order, whose offset from the first root
        ' lies strictly below the path distance. Example: two increasing regions with offsets 0
        ' and 300 and CurrentStation 1000 and 5000; a distance of 350 picks the second region and
        ' gives 5000 + 50 = 5050.
        For Each loRegion In CollectAllRegions()
            If lfPathDist > loRegion.InternalStation.GetValue - lfStartInternal Then
                loCurrentRegion = loRegion
            Else
                Exit For
            End If
        Next
        Dim lfReturn As Double
        ' When no region qualifies, for example at a path distance of 0, lfReturn keeps its
        ' default value of 0.
        If loCurrentRegion IsNot Nothing Then
            If loCurrentRegion.IsIncreasing.GetValue Then
                lfReturn = loCurrentRegion.CurrentStation.GetValue + (lfPathDist - (loCurrentRegion.InternalStation.GetValue - lfStartInternal))
            Else
                lfReturn = loCurrentRegion.CurrentStation.GetValue - (lfPathDist - (loCurrentRegion.InternalStation.GetValue - lfStartInternal))
            End If
        End If
        Return lfReturn
    End Function

#Region " Properties "
    ''' <summary>
    ''' Returns the backing dictionary itself, so lines added or removed through it change what
    ''' FindCoordinates and FindStation see.
    ''' </summary>
    Public ReadOnly Property GeometryCollection() As IDictionary(Of String, Line)
        Get
            Return moGeometryCollection
        End Get
    End Property
    Public ReadOnly Property LineColor As TGColor
        Get
            Return Properties.ItemAsColor(eProperty.LineColor)
        End Get
    End Property
    Public ReadOnly Property LineWidth As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.LineWidth)
        End Get
    End Property
    Public ReadOnly Property Name As TGString
        Get
            Return Properties.ItemAsString(eProperty.Name)
        End Get
    End Property
    Public Property Key As String Implements IKey(Of String).Key
        Get
            Return msKey
        End Get
        Private Set(ByVal value As String)
            msKey = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only Name changes are re-raised, with this alignment as the sender.
    ''' </summary>
    Private Sub Properties_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(Name)
                RaiseEvent PropertyChanged(Me, e)
        End Select
    End Sub

    Public Overrides Function ToString() As String
        Return Name.GetValue
    End Function
End Class
