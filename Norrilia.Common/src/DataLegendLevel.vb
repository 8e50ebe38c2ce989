' Holds one legend band made of a color and a lower bound, both kept in a PropertyCollection keyed
' by the private enum. Any property change is passed on as the Changed event. Levels sort by lower
' bound from highest to lowest. Load and Save round-trip the properties through the property XML
' reader and writer, and Save wraps them in a ChartLegendLevel element.
Imports LORDATIX.Properties

Public NotInheritable Class DataLegendLevel
    Implements IComparable(Of DataLegendLevel)

    Private Enum eProperty
        Color = 1
        LowerBound = 2
    End Enum

    Friend Event Changed()

    Private WithEvents Properties As PropertyCollection

    Public ReadOnly Property Color As TGColor
        Get
            Return Properties.ItemAsColor(eProperty.Color)
        End Get
    End Property

    Public ReadOnly Property LowerBound As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.LowerBound)
        End Get
    End Property

    Friend Sub New()
        Properties = New PropertyCollection()

        Properties.Add(New TGColor(eProperty.Color, "Color"))
        Properties.Add(eProperty.LowerBound, "LowerBound", eDataType.Float)
    End Sub

    Friend Sub New(ByVal afLowerBound As Single, ByVal aiColor As Drawing.Color)
        ' Chains to the parameterless constructor so both properties exist before their values are
        ' set.
        Me.New()

        LowerBound.SetValue(afLowerBound)
        Color.SetValue(aiColor)
    End Sub

    Friend Sub Load(ByVal aoXML As Xml.XPath.XPathNavigator)
        PropertiesXmlReader.LoadData(Properties, aoXML)
    End Sub

    Private Sub moProperties_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles Properties.PropertyChanged
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' The comparison is reversed, so sorting is descending: with this at 10 and other at 20,
    ''' 20.CompareTo(10) gives 1, and this level sorts after the other.
    ''' </summary>
    Friend Function CompareTo(ByVal other As DataLegendLevel) As Integer
        Return other.LowerBound.GetValue.CompareTo(LowerBound.GetValue)
    End Function

    ''' <summary>
    ''' The interface member delegates to the Friend CompareTo so sorted collections use the same
    ''' descending order.
    ''' </summary>
    Private Function CompareTo1(other As DataLegendLevel) As Integer Implements IComparable(Of DataLegendLevel).CompareTo
        Return Me.CompareTo(other)
    End Function

    Friend Sub Save(aoWriter As Xml.XmlWriter)
        aoWriter.WriteStartElement("ChartLegendLevel")
        PropertiesXmlWriter.Write(Properties, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    Friend Sub SetUnitSystem(aiUnit As LORDATIX.Units.eUnit)
        ' Only the lower bound carries a unit, so only it is switched.
        LowerBound.SetUnit(aiUnit, True)
    End Sub
End Class
