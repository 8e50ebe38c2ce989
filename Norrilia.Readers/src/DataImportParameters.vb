''' <summary>
''' Holds import settings: primary and secondary spatial reference systems, and a drum width stored
''' in a private property collection keyed by an enum.
''' </summary>
Public NotInheritable Class DataImportParameters
    Private Enum eProperty
        DrumWidth = 1
    End Enum

    Private Property Properties As LORDATIX.Properties.PropertyCollection
    Public Property PrimarySRS As LORDATIX.GeoFramework.SpatialReferenceSystem
    Public Property SecondarySRS As LORDATIX.GeoFramework.SpatialReferenceSystem

    Public ReadOnly Property DrumWidth As LORDATIX.Properties.TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.DrumWidth)
        End Get
    End Property

    Public Sub New()
        Me.Properties = New LORDATIX.Properties.PropertyCollection()
        Me.Properties.Add(eProperty.DrumWidth, NameOf(Me.DrumWidth), LORDATIX.Properties.eDataType.DTSingle)
        ' DrumWidth reads the item back from the collection, so this must follow Add; it sets feet
        ' as the width's unit.
        Me.DrumWidth.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.Foot)
    End Sub

End Class
