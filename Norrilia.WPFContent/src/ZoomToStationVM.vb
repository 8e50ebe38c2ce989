' Turns a station picked through a StationSelectionVM into map coordinates. Each constructor fixes
' the stored and target reference systems, builds the station picker, and subscribes to its
' PropertyChanged. When the picker reports new Coordinates, the handler projects them from the
' alignment's system into the target system and publishes the result through Coordinates and
' IsValid.
Imports System.ComponentModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win
Imports Norrilia.Common

Public NotInheritable Class ZoomToStationVM
    Inherits LORDATIX.ObservableObject

#Region "Constants"

#End Region

#Region "Fields"

#End Region

#Region "Properties"

    Public Property IsValid As Boolean
        Get
            Return mIsValid
        End Get
        Set(value As Boolean)
            [Set](mIsValid, value, "IsValid")
        End Set
    End Property
    Private mIsValid As Boolean

    Public Property Coordinates As Windows.Point
        Get
            Return mCoordinates
        End Get
        Private Set(value As Windows.Point)
            ' Coordinates raises no change notification; the handler sets IsValid after it, so
            ' anything watching IsValid finds the new point already stored.
            mCoordinates = value
        End Set
    End Property
    Private mCoordinates As Windows.Point

    Private Sub StationSelectionVM_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Coordinates" Then
            ' NaN in either axis means there is no usable station, so IsValid is cleared and the
            ' previous Coordinates stay as they were.
            If Double.IsNaN(StationSelectionVM.Coordinates.X) OrElse Double.IsNaN(StationSelectionVM.Coordinates.Y) Then
                IsValid = False
            Else
                Dim loCoord As ScalarResult = Projection.ScalarConversion(StationSelectionVM.Coordinates.X, StationSelectionVM.Coordinates.Y, StoredSRS, TargetSRS)
                ' On a failed conversion neither property changes, so IsValid keeps whatever value
                ' it had before.
                If loCoord.Result = eConversionResult.Success Then
                    Coordinates = New Windows.Point(loCoord.X, loCoord.Y)
                    IsValid = True
                End If
            End If
        End If
    End Sub

    Public ReadOnly Property StationSelectionVM As StationSelectionVM

    Private ReadOnly Property StoredSRS As SpatialReferenceSystem
    Private ReadOnly Property TargetSRS As SpatialReferenceSystem

#End Region

#Region "Construction"

    Public Sub New(aoAlignments As IEnumerable(Of Alignment), aoAlignmentSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, aoStationInterval As TGSingle)
        'Set the SRS's
        _StoredSRS = aoAlignmentSRS
        ' Alignments stored in Web Mercator stay in Web Mercator; any other system is projected to
        ' GRS80.
        If StoredSRS.Matches(KnownSpatialReferences.WebMercator, False) Then
            _TargetSRS = KnownSpatialReferences.WebMercator
        Else
            _TargetSRS = KnownSpatialReferences.GRS80
        End If

        _StationSelectionVM = New StationSelectionVM(aoAlignments, aoStationInterval)
        StationSelectionVM.RegionLabelText = Norrilia.Languages.Strings.Region

        ' The handler reacts only to a change of Coordinates, so the picker's other property
        ' changes, such as the label set above, are ignored.
        AddHandler StationSelectionVM.PropertyChanged, AddressOf StationSelectionVM_PropertyChanged
    End Sub

    ''' <summary>
    ''' Same setup as the other constructor, but the picker is built from a single alignment.
    ''' </summary>
    Public Sub New(aoAlignment As Alignment, aoAlignmentSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, aoStationInterval As TGSingle)
        'Set the SRS's
        _StoredSRS = aoAlignmentSRS
        If StoredSRS.Matches(KnownSpatialReferences.WebMercator, False) Then
            _TargetSRS = KnownSpatialReferences.WebMercator
        Else
            _TargetSRS = KnownSpatialReferences.GRS80
        End If

        _StationSelectionVM = New StationSelectionVM(aoAlignment, aoStationInterval)
        StationSelectionVM.RegionLabelText = Norrilia.Languages.Strings.Region

        AddHandler StationSelectionVM.PropertyChanged, AddressOf StationSelectionVM_PropertyChanged
    End Sub

#End Region

#Region "Methods"

#End Region

End Class
