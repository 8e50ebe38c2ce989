' Represents a sublot as a GeometryBase shape. Its key, coordinates, name, start distance and
' length are stored in a PropertyCollection keyed by the private enum, and the ActualEastings and
' ActualNorthings overrides hand the coordinate arrays to the base class. IKey(Of String) is
' satisfied by the key's string value, so keyed collections index sublots by it. The constructor
' registers the properties, creates a new key and sets units. SetUnitSystem later switches start
' distance and length to the location unit while the coordinates stay in meters.
Imports LORDATIX.Collections
Imports LORDATIX.Geometry
Imports LORDATIX.Properties

Public NotInheritable Class Sublot
    Inherits GeometryBase
    Implements IKey(Of String)

    ''' <summary>
    ''' The enum values are not consecutive; only these members are registered in the constructor.
    ''' </summary>
    Private Enum eProperty
        Key = 1

        Northings = 3
        Eastings = 4

        Name = 7

        StartDistance = 15
        Length = 16
    End Enum

    Private Property Properties As PropertyCollection

    Public ReadOnly Property Key As TGString
        Get
            Return Properties.ItemAsString(eProperty.Key)
        End Get
    End Property

    Public Overrides ReadOnly Property ActualEastings As TGDoubleArray
        Get
            Return Properties.ItemAsDoubleArray(eProperty.Eastings)
        End Get
    End Property

    Public Overrides ReadOnly Property ActualNorthings As TGDoubleArray
        Get
            Return Properties.ItemAsDoubleArray(eProperty.Northings)
        End Get
    End Property

    Public Overrides ReadOnly Property Name As TGString
        Get
            Return Properties.ItemAsString(eProperty.Name)
        End Get
    End Property

    Public ReadOnly Property StartDistance As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.StartDistance)
        End Get
    End Property

    Public ReadOnly Property Length As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.Length)
        End Get
    End Property

    ''' <summary>
    ''' Held outside the PropertyCollection, so it is not part of the registered properties.
    ''' </summary>
    Friend Property CenterlinePath As I2DCoordinateSequenceDouble

    ''' <summary>
    ''' Private explicit implementation that returns the key's current string value.
    ''' </summary>
    Private ReadOnly Property Key1 As String Implements IKey(Of String).Key
        Get
            Return Key.GetValue
        End Get
    End Property


    Friend Sub New()
        Properties = New PropertyCollection

        Properties.Add(eProperty.Key, "Key", eDataType.String)

        Properties.Add(eProperty.Eastings, "Eastings", eDataType.DoubleArray)
        Properties.Add(eProperty.Northings, "Northings", eDataType.DoubleArray)

        Properties.Add(eProperty.Name, "Name", eDataType.String)

        Properties.Add(eProperty.StartDistance, "StartDistance", eDataType.Float)
        Properties.Add(eProperty.Length, "Length", eDataType.Float)

        Key.SetValue(Readers.ReaderUtils.CreateKey)
        ' Start distance and length are set up with both feet and meter units, while the
        ' coordinate arrays get meters only.
        StartDistance.NumericInfo.InitializeUnits(True, LORDATIX.Units.eUnit.Feet, LORDATIX.Units.eUnit.Meter)
        Length.NumericInfo.InitializeUnits(True, LORDATIX.Units.eUnit.Feet, LORDATIX.Units.eUnit.Meter)
        Me.ActualEastings.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.Meter)
        Me.ActualNorthings.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.Meter)
    End Sub

    Protected Overrides Sub ProcessChange()
    End Sub

    ''' <summary>
    ''' Only length-type values follow the chosen location unit; coordinates are left in meters.
    ''' </summary>
    Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        Length.SetUnit(aoUnits.LocationUnit, True)
        StartDistance.SetUnit(aoUnits.LocationUnit, True)
    End Sub

    Friend Overrides Sub Write(ByVal aoWriter As Xml.XmlWriter)
    End Sub
End Class
