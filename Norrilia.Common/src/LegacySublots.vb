' Holds one sublot in the older XML layout. Corner coordinates, name, lengths, keys and centerline
' coordinates are kept in a PropertyCollection keyed by the private enum. The constructor
' registers every stored property, assigns a freshly created key, sets meters on the coordinate
' arrays and sizes them to two entries. Read then loads the property values from XML and reads the
' spatial reference separately, because that is not part of the collection.
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties


Friend NotInheritable Class LegacySublots
    Private Enum eProperty
        Northings = 1
        Eastings = 2

        Name = 3
        Length = 4
        Width = 5

        Key = 6
        FilterKey = 7

        IsGenerated = 8

        CenterlineNorthings = 9
        CenterlineEastings = 10
    End Enum

    Private ReadOnly Property Properties As PropertyCollection

    ''' <summary>
    ''' Kept outside the PropertyCollection, so Read fills it from its own XML node.
    ''' </summary>
    Friend Property SpatialReference As SpatialReferenceSystem

    Friend ReadOnly Property Key As TGString
        Get
            Return Properties.ItemAsString(eProperty.Key)
        End Get
    End Property

    Friend ReadOnly Property Northings As TGDoubleArray
        Get
            Return Properties.ItemAsDoubleArray(eProperty.Northings)
        End Get
    End Property

    Friend ReadOnly Property Eastings As TGDoubleArray
        Get
            Return Properties.ItemAsDoubleArray(eProperty.Eastings)
        End Get
    End Property

    Friend ReadOnly Property FilterKey As TGString
        Get
            Return Properties.ItemAsString(eProperty.FilterKey)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other accessors, this returns the plain string value rather than the property
    ''' object.
    ''' </summary>
    Friend ReadOnly Property Name As String
        Get
            Return Properties.ItemAsString(eProperty.Name).GetValue
        End Get
    End Property

    ''' <summary>
    ''' Exposes the Length property under a different name.
    ''' </summary>
    Friend ReadOnly Property IntervalLength As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.Length)
        End Get
    End Property

    Friend Sub New()
        _Properties = New PropertyCollection

        Properties.Add(eProperty.Eastings, "Eastings", eDataType.DoubleArray)
        Properties.Add(eProperty.Northings, "Northings", eDataType.DoubleArray)

        Properties.Add(eProperty.Name, "Name", eDataType.String)
        Properties.Add(eProperty.Length, "Length", eDataType.Float)
        Properties.Add(eProperty.Width, "Width", eDataType.Float)

        Properties.Add(eProperty.Key, "Key", eDataType.String)
        Properties.Add(eProperty.FilterKey, "FilterKey", eDataType.String)

        Properties.Add(eProperty.CenterlineNorthings, "CenterlineNorthings", eDataType.DoubleArray)
        Properties.Add(eProperty.CenterlineEastings, "CenterlineEastings", eDataType.DoubleArray)

        ' Every new instance gets its own generated key before any XML is loaded.
        Key.SetValue(Readers.ReaderUtils.CreateKey)

        Eastings.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.Meter)
        Northings.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.Meter)

        ' Both coordinate arrays start with two entries.
        Eastings.Resize(2, True)
        Northings.Resize(2, True)
    End Sub

    Friend Sub Read(aoXML As Xml.XPath.XPathNavigator)
        PropertiesXmlReader.LoadData(Properties, aoXML)

        ' Runs after the property load and reads from the SpatialReference node of the same XML
        ' element.
        Readers.ReaderUtils.ReadSRS(aoXML, "SpatialReference", SpatialReference)
    End Sub
End Class
