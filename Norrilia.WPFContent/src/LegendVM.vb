Imports System.Collections.ObjectModel
Imports System.Windows.Media
Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers

''' <summary>
''' A machine project's data legend as the map shows it: a caption, the background and one entry
''' (lower bound and colour) per level, highest level first. Update refreshes it from the legend.
''' </summary>
Public NotInheritable Class LegendVM
    Inherits ObservableObject

    ''' <summary>
    ''' Holds a legend's fixed identity, set once in the constructor, and its display state, which
    ''' Update rebuilds from a DataLegend. The changing properties go through the inherited [Set]
    ''' helper, so bound views can hear of each change. Update clears and refills LegendItems, so an
    ''' update replaces every entry rather than merging them. The constructor ends by calling
    ''' Update, so a new instance is already filled.
    ''' </summary>
    Public ReadOnly Property Key As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property MachineCategory As eMachineCategory
    Public ReadOnly Property MachineCategoryName As String
    Public ReadOnly Property MachineProjectKey As String
    Public ReadOnly Property LegendItems As New ObservableCollection(Of LegendItemVM)

    Public Property Measurement As eDataSource
        Get
            Return mMeasurement
        End Get
        Private Set(value As eDataSource)
            [Set](mMeasurement, value)
        End Set
    End Property
    Private mMeasurement As eDataSource

    Public Property MeasurementUnit As eUnit
        Get
            Return mMeasurementUnit
        End Get
        Private Set(value As eUnit)
            [Set](mMeasurementUnit, value)
        End Set
    End Property
    Private mMeasurementUnit As eUnit

    ''' <summary>The caption: the measurement name and, when it has one, its unit in parentheses.</summary>
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Private Set(value As String)
            [Set](mDescription, value)
        End Set
    End Property
    Private mDescription As String

    Public Property LegendBackground As SolidColorBrush
        Get
            Return mLegendBackground
        End Get
        Private Set(value As SolidColorBrush)
            [Set](mLegendBackground, value)
        End Set
    End Property
    Private mLegendBackground As SolidColorBrush

    Public Sub New(aoLegend As DataLegend, asName As String, aeCategory As eMachineCategory, asMachineProjectKey As String)
        Key = aoLegend.Key
        Name = asName
        MachineCategory = aeCategory
        ' The namespace qualifier is needed because, inside this class, MachineCategory alone
        ' means the property declared above.
        MachineCategoryName = Readers.MachineCategory.ToString(aeCategory)
        MachineProjectKey = asMachineProjectKey
        Update(aoLegend)
    End Sub

    Public Sub Update(aoLegend As DataLegend)
        Measurement = aoLegend.Measurement
        MeasurementUnit = aoLegend.MeasurementUnit
        Dim lsUnit As String = String.Empty
        ' With no unit the suffix stays empty, so Description is just the name; otherwise the
        ' unit's symbol, in parentheses, is appended as UnitConversion formats it.
        If MeasurementUnit <> eUnit.None Then lsUnit = UnitConversion.Units(MeasurementUnit).ToString(UnitFormat.SymbolInParentheses)
        Description = Name & lsUnit
        LegendBackground = New SolidColorBrush(ToMediaColor(aoLegend.BackgroundColor.GetValue()))
        ' A negative precision is clamped to 0, so the format is at least "F0". For example,
        ' precision 2 turns a lower bound of 3.14159 into 3.14, while -1 turns it into 3, with the
        ' current culture's decimal separator.
        Dim liDigits As Integer = System.Math.Max(0, aoLegend.Precision.GetValue())
        LegendItems.Clear()
        ' Levels are sorted by lower bound, largest first, so bounds 0, 10 and 5 are added as 10,
        ' 5 and 0; the order of LegendItems is the order shown.
        For Each loLevel In aoLegend.Levels.OrderByDescending(Function(item) item.LowerBound.GetValue())
            LegendItems.Add(New LegendItemVM(loLevel.LowerBound.GetValue().ToString("F" & liDigits), New SolidColorBrush(ToMediaColor(loLevel.Color.GetValue()))))
        Next
    End Sub

    ''' <summary>
    ''' Converts a System.Drawing colour channel by channel, alpha included, into the WPF colour the
    ''' brushes need.
    ''' </summary>
    Private Shared Function ToMediaColor(aoColor As System.Drawing.Color) As Color
        Return Color.FromArgb(aoColor.A, aoColor.R, aoColor.G, aoColor.B)
    End Function

End Class

''' <summary>One legend entry: its lower bound as text and its colour.</summary>
Public NotInheritable Class LegendItemVM
    Public ReadOnly Property Text As String
    Public ReadOnly Property Color As SolidColorBrush

    Public Sub New(asText As String, aoColor As SolidColorBrush)
        Text = asText
        Color = aoColor
    End Sub
End Class
