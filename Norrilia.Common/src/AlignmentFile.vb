' Acts as a file-level container for alignments, carrying its own key, name, filename,
' imported-file key and spatial reference. Read and Write round-trip a FileOverlay element and
' hand each GeometryFeature child to Alignment. Line moves inside an alignment surface here as
' DrawingChanged, with the file key added in front. CreateUniqueName picks an alignment name not
' yet in use. CheckResolution resamples long lines through Web Mercator.
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Collections
Imports Norrilia.Readers
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization
Imports System.ComponentModel

Public NotInheritable Class AlignmentFile
    Implements INotifyPropertyChanged, IKey(Of String)
    Private Enum eProperty
        Key = 1
        Name
        Filename
        ImportedFileKey
    End Enum
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event NameChanged(ByVal asKey As String)
    Friend Event DrawingChanged(ByVal asOverlayKey As String, ByVal asDrawingKey As String, ByVal asObjectKey As String)
    ''' <summary>
    ''' Key is stored here alongside the other properties, so PropertiesXmlReader and
    ''' PropertiesXmlWriter persist it with them.
    ''' </summary>
    Private ReadOnly Property Properties As New PropertyCollection()

    Public Sub New()
        Properties.Add(eProperty.Key, eProperty.Key.ToString, eDataType.String)
        Properties.Add(eProperty.Name, eProperty.Name.ToString, eDataType.String)
        Properties.Add(eProperty.Filename, eProperty.Filename.ToString, eDataType.String)
        Properties.Add(eProperty.ImportedFileKey, eProperty.ImportedFileKey.ToString, eDataType.String)


        Key = ReaderUtils.CreateKey()
        _Alignments = New ObservableKeyedCollection(Of String, Alignment)
        AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
    End Sub

    Public Property Key As String Implements IKey(Of String).Key
        Get
            Return Properties.ItemAsString(eProperty.Key).GetValue()
        End Get
        Friend Set(value As String)
            Properties.ItemAsString(eProperty.Key).SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Every property change is forwarded, including Key. A Name change additionally raises
    ''' NameChanged with the file key.
    ''' </summary>
    Private Sub Properties_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = Name.Name Then
            RaiseEvent NameChanged(Key)
        End If
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Returns asName when no alignment uses it; otherwise it returns the first free "asName (n)",
    ''' with n starting at 1. Example: if "Road" and "Road (1)" are taken, the loop tries Road, then
    ''' Road (1), then returns Road (2).
    ''' </summary>
    Friend Function CreateUniqueName(ByVal asName As String) As String
        Dim lsName As String = asName
        Dim lbNeedsNewName As Boolean
        Dim liSuffix As Integer = 0
        Do
            If liSuffix <> 0 Then
                lsName = String.Format(CultureInfo.CurrentCulture, "{0} ({1})", asName, liSuffix.ToString(CultureInfo.CurrentCulture))
                ' The flag is cleared on every retry, so the loop ends as soon as a candidate
                ' matches no alignment.
                lbNeedsNewName = False
            End If
            For Each loSF In Alignments
                If loSF.Name.GetValue() = lsName Then
                    lbNeedsNewName = True
                    liSuffix += 1
                    Exit For
                End If
            Next
        Loop While lbNeedsNewName
        Return lsName
    End Function

    ''' <summary>
    ''' Reads the spatial reference and properties, then reads each child of the required
    ''' GeometryFeatures element as an Alignment. Each one is appended and its ObjectChanged event
    ''' is subscribed.
    ''' </summary>
    Friend Sub Read(ByVal aoXML As XPathNavigator)
        ReaderUtils.ReadSRS(aoXML, "SpatialReference", SpatialReference)
        PropertiesXmlReader.LoadData(Properties, aoXML)

        Dim loGeometryFeature As Alignment
        For Each loElement As XPathNavigator In aoXML.SelectSingleNode("GeometryFeatures").SelectChildren(XPathNodeType.Element)
            loGeometryFeature = New Alignment
            loGeometryFeature.Read(loElement)
            Alignments.Add(loGeometryFeature)
            AddHandler loGeometryFeature.ObjectChanged, AddressOf GeometryFeature_ObjectChanged
        Next
    End Sub

    Friend Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("FileOverlay")

        ReaderUtils.WriteSRS(aoWriter, "SpatialReference", SpatialReference)

        PropertiesXmlWriter.Write(Properties, aoWriter)

        aoWriter.WriteStartElement("GeometryFeatures")
        For Each loGF As Alignment In Alignments
            loGF.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()

        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Adds this file's key in front, producing the file, alignment and line keys.
    ''' </summary>
    Private Sub GeometryFeature_ObjectChanged(ByVal asFeatureKey As String, ByVal asObjectKey As String)
        RaiseEvent DrawingChanged(Key, asFeatureKey, asObjectKey)
    End Sub

    ''' <summary>
    ''' Measures each line in Web Mercator, whose units are metres. A line longer than 1000 is
    ''' resampled with UpsamplePath at 1000, converted back to this file's spatial reference and
    ''' stored. A failed conversion in either direction leaves the line's vertices unchanged.
    ''' </summary>
    Friend Sub CheckResolution()
        Dim loResult As New ArrayResult
        Dim loEsGt1km As New List(Of Double)(100)
        Dim loNsGt1km As New List(Of Double)(100)
        For Each loGF In Alignments
            For Each loMDL In loGF.GeometryCollection.Values()
                If SpatialReference.Matches(KnownSpatialReferences.WebMercator, False) Then
                    loResult.X = loMDL.ActualEastings.GetValues()
                    loResult.Y = loMDL.ActualNorthings.GetValues()
                    loResult.Result = eConversionResult.Success
                Else
                    loResult = Projection.ArrayConversion(loMDL.ActualEastings.GetValues(), loMDL.ActualNorthings.GetValues(), SpatialReference, KnownSpatialReferences.WebMercator)
                End If
                If loResult.Result = eConversionResult.Success Then
                    ' Written as Not (length <= 1000), so a NaN length also goes on to resampling.
                    If Not (Geometry.GeometryUtils.PathLength(loResult.X, loResult.Y) <= 1000) Then
                        loEsGt1km.Clear()
                        loNsGt1km.Clear()
                        Dim loSamples = Geometry.GeometryUtils.UpsamplePath(loResult.X, loResult.Y, 1000)
                        loResult = Projection.ArrayConversion(loSamples.Item1, loSamples.Item2, KnownSpatialReferences.WebMercator, SpatialReference)
                        If loResult.Result = eConversionResult.Success Then
                            loMDL.BeginUpdate()
                            loMDL.ActualEastings.SetValues(loResult.X)
                            loMDL.ActualNorthings.SetValues(loResult.Y)
                            loMDL.EndUpdate()
                        End If
                    End If
                End If
            Next
        Next
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Read fills this from the SpatialReference element, and Write and CheckResolution use it.
    ''' </summary>
    Public Property SpatialReference As SpatialReferenceSystem
    Public ReadOnly Property Name As TGString
        Get
            Return Properties.ItemAsString(eProperty.Name)
        End Get
    End Property
    Public ReadOnly Property Filename As TGString
        Get
            Return Properties.ItemAsString(eProperty.Filename)
        End Get
    End Property
    Public ReadOnly Property ImportedFileKey As TGString
        Get
            Return Properties.ItemAsString(eProperty.ImportedFileKey)
        End Get
    End Property
    Public ReadOnly Property Alignments As ObservableKeyedCollection(Of String, Alignment)
#End Region
End Class
