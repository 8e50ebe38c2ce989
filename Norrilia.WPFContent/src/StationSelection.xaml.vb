' Lets the user pick an alignment, one of its station regions and a station text, and turns that
' choice into a point in Coordinates. Both constructors fix the alignment list and compose the
' station caption from the interval's unit symbol. Choosing an alignment rebuilds Regions and
' picks a lone region. Changing the region or the station text reruns FindCoordinates, which
' parses the station, converts it from the interval's unit into the region's unit and asks the
' alignment for the point.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports LORDATIX
Imports Norrilia.Common

Public NotInheritable Class StationSelectionV

End Class

Public NotInheritable Class StationSelectionVM
    Inherits ObservableObject

#Region "Constructors"
    ''' <summary>
    ''' Initializes the View Model for Alignments referencing the Project
    ''' </summary>
    ''' <param name="aoAlignments">The Alignments to choose from</param>
    ''' <param name="aoStationInterval">Station Interval used for display and conversion</param>
    ''' <remarks>Alignments must be from a Project AlignmentFile</remarks>
    Public Sub New(aoAlignments As IEnumerable(Of Common.Alignment),
                   aoStationInterval As Properties.TGSingle)
        ' Assigned through the backing field because StationInterval is a read-only auto property.
        _StationInterval = aoStationInterval
        ' The enumerable is read once into a new collection, so Alignments is a fixed list that
        ' callers cannot modify.
        Dim loAlignments As New Collection(Of common.Alignment)
        For Each lo_alignment In aoAlignments
            loAlignments.Add(lo_alignment)
        Next
        _Alignments = New ReadOnlyCollection(Of common.Alignment)(loAlignments)

        ' A lone alignment is selected at once, which also builds Regions and may select a region.
        If Alignments.Count = 1 Then
            SelectedAlignment = Alignments.First
        End If

        ' The caption is the localized station word followed directly by the interval unit's
        ' symbol, with no separator.
        _StationLabelText = $"{Languages.Strings.Station}{aoStationInterval.NumericInfo.Unit.ToString(Units.UnitFormat.UnitSymbol)}"
    End Sub

    ''' <summary>
    ''' Initializes the View Model for a specific Alignments referencing the Project
    ''' </summary>
    ''' <param name="aoAlignment">The Alignment</param>
    ''' <param name="aoStationInterval">Station Interval used for display and conversion</param>
    ''' <remarks>Alignment must be from a Project AlignmentFile</remarks>
    Public Sub New(aoAlignment As Common.Alignment,
                   aoStationInterval As Properties.TGSingle)
        _StationInterval = aoStationInterval
        Dim loAlignments As New Collection(Of common.Alignment)
        loAlignments.Add(aoAlignment)
        _Alignments = New ReadOnlyCollection(Of common.Alignment)(loAlignments)

        ' The given alignment is always selected, so Regions is filled right away.
        SelectedAlignment = aoAlignment
        _StationLabelText = $"{Languages.Strings.Station}{aoStationInterval.NumericInfo.Unit.ToString(Units.UnitFormat.UnitSymbol)}"
    End Sub
#End Region

#Region "Properties"
    Public Property Regions As ReadOnlyCollection(Of Common.StationRegion)
        Get
            Return mRegions
        End Get
        Private Set
            [Set](mRegions, Value)
        End Set
    End Property
    Private mRegions As ReadOnlyCollection(Of Common.StationRegion)

    Public ReadOnly Property Alignments As ReadOnlyCollection(Of Common.Alignment)

    Public Property SelectedAlignment As Common.Alignment
        Get
            Return mSelectedAlignment
        End Get
        Set
            If [Set](mSelectedAlignment, Value) Then
                ' Regions is rebuilt for every new alignment. SelectedRegion becomes the lone
                ' region, or is cleared when there are zero or several regions.
                Regions = New ReadOnlyCollection(Of Common.StationRegion)(SelectedAlignment.StationRegions)

                If Regions.Count = 1 Then
                    SelectedRegion = Regions.First
                Else
                    ' Clearing a previously set region reruns FindCoordinates, which then resets
                    ' Coordinates to NaN.
                    SelectedRegion = Nothing
                End If
            End If
        End Set
    End Property
    Private mSelectedAlignment As Common.Alignment

    Public Property SelectedRegion As Common.StationRegion
        Get
            Return mSelectedRegion
        End Get
        Set
            If [Set](mSelectedRegion, Value) Then
                FindCoordinates()
            End If
        End Set
    End Property
    Private mSelectedRegion As Common.StationRegion

    Public Property RegionLabelText As String
        Get
            Return mRegionLabelText
        End Get
        Set
            [Set](mRegionLabelText, Value)
        End Set
    End Property
    Private mRegionLabelText As String

    Public ReadOnly Property StationLabelText As String

    Public Property Station As String
        Get
            Return mStation
        End Get
        Set(value As String)
            If [Set](mStation, value) Then
                FindCoordinates()
            End If
        End Set
    End Property
    Private mStation As String = String.Empty

    Private ReadOnly Property StationInterval As Properties.TGSingle

    ''' <summary>
    ''' Is NaN, NaN when no region is selected. It keeps its last value when the station text does
    ''' not parse or the unit conversion fails.
    ''' </summary>
    Friend Property Coordinates As PointD
        Get
            Return mCoordinates
        End Get
        Set
            [Set](mCoordinates, Value)
        End Set
    End Property
    Private mCoordinates As PointD
#End Region

    Private Sub FindCoordinates()
        If SelectedRegion Is Nothing Then
            Coordinates = New PointD(Double.NaN, Double.NaN)
            Return
        End If

        ' The interval is rounded to Integer by CInt before the station text is parsed.
        Dim ldStation As Double = Reports.ReportUtils.FromStationString(Station, CInt(StationInterval.GetValue))
        If Not Double.IsNaN(ldStation) Then
            ' ldStation is both the input and the output. The point is looked up only when the
            ' conversion into the region's unit succeeds.
            If Units.UnitConversion.ConvertScalar(ldStation,
                                                  ldStation,
                                                  StationInterval.NumericInfo.Unit.ID,
                                                  SelectedRegion.CurrentStation.NumericInfo.Unit.ID) Then
                Coordinates = SelectedAlignment.FindCoordinates(SelectedRegion, ldStation)
            End If
        End If
    End Sub

End Class
