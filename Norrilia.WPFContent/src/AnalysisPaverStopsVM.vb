' Drives the paver stops analysis sheet, which shows a table of paver stops and a marker on the
' map for each stop. The constructor sets up each child map view with paver stop clustering and
' selects the paver thermal profile legend. Update reads the thermal profile results and rebuilds
' Table, may switch the map data view, and then calls CreateMapShapes to rebuild the markers.
' Results is Nothing until Update has run, so CreateMapShapes and the zoom command depend on that
' call happening first. Read and Write hand the map state to MapVM, and Dispose releases MapVM
' along with Table.
Imports System.IO
Imports System.Xml
Imports System.Globalization
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports Norrilia.Common
Imports Norrilia.Readers
Imports PaverStopResult = Norrilia.Common.PaverStopResult
Imports ThermalProfileResults = Norrilia.Common.ThermalProfileResults
Imports ThermalProfileReports = Norrilia.Reports.ThermalProfileReports
Imports TemperatureSummary = Norrilia.Common.TemperatureSummary
Imports Locale = Norrilia.Languages.Languages
Imports Telerik.Windows.Controls.Map
Imports Telerik.Windows.Controls.Map.Layers

Public NotInheritable Class AnalysisPaverStopsVM
    Inherits Reports.ContentVM : Implements IDisposable

#Region "Private Variables"
    Private disposedValue As Boolean
    Private _CurrentProject As Project
    Private _CurrentMachineProject As MachineProject
    Private _MapVM As MapParentVM
    ''' <summary>
    ''' A value of -1 means no row is selected, and ZoomToPaverStop_CanExecute checks for it. Any
    ''' other value is used directly as an index into Results.PaverStops.
    ''' </summary>
    Private mSelectedRowIndex As Int32 = -1
    Private mResults As ThermalProfileResults
    Private mTable As System.Data.DataTable
#End Region

#Region "Properties"
    Public ReadOnly Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
    End Property

    Public ReadOnly Property CurrentMachineProject As MachineProject
        Get
            Return _CurrentMachineProject
        End Get
    End Property

    Public ReadOnly Property MapVM As MapParentVM
        Get
            Return _MapVM
        End Get
    End Property

    Public Property SelectedRowIndex() As Int32
        Get
            Return mSelectedRowIndex
        End Get
        Set
            ' Goes through the base [Set] under the name "SelectedRowIndex", while Results, just
            ' below, assigns its field directly.
            [Set](mSelectedRowIndex, Value, "SelectedRowIndex")
        End Set
    End Property

    Public Property Results As ThermalProfileResults
        Get
            Return mResults
        End Get
        Private Set(Value As ThermalProfileResults)
            mResults = Value
        End Set
    End Property

    Public Property Table() As System.Data.DataTable
        Get
            Return mTable
        End Get
        Private Set
            [Set](mTable, Value, "Table")
        End Set
    End Property

#End Region

#Region "Commands"
#Region "Grid Copy"
    ''' <summary>
    ''' The False argument is MvvmLight's keepTargetAlive, so the command holds only a weak
    ''' reference to its handler methods.
    ''' </summary>
    Public ReadOnly Property GridCopy As RelayCommand = New RelayCommand(AddressOf GridCopy_Execute, AddressOf GridCopy_CanExecute, False)
    Private Function GridCopy_CanExecute() As Boolean
        ' When Table is Nothing, the null-conditional comparison yields Nothing, which If treats
        ' as False, so the command stays disabled until Update has built a table.
        If Table?.Rows.Count > 0 Then Return True Else Return False
    End Function

    Private Sub GridCopy_Execute()
        ' Uses the current culture, so numbers in the copied text follow the user's regional
        ' format.
        Using oWriter As New StringWriter(CultureInfo.CurrentCulture)
            WpfUtils.SaveDataViewToStream(Table.DefaultView, oWriter)
            Dim str As String = oWriter.ToString

            ' If the export is empty, the clipboard is cleared rather than left holding an earlier
            ' copy.
            If String.IsNullOrEmpty(str) Then
                Clipboard.Clear()
                Return
            End If
            ' Passing True keeps the text on the clipboard after the application exits. Any
            ' exception from the clipboard is ignored, so the command never throws here.
            Try
                Clipboard.SetDataObject(str, True)
            Catch
            End Try
        End Using
    End Sub
#End Region

#Region "Zoom"
    Public ReadOnly Property ZoomToPaverStop As RelayCommand = New RelayCommand(AddressOf ZoomToPaverStop_Execute, AddressOf ZoomToPaverStop_CanExecute, False)
    Private Function ZoomToPaverStop_CanExecute() As Boolean
        Return If(SelectedRowIndex = -1, False, True)
    End Function

    Private Sub ZoomToPaverStop_Execute()
        Dim oResult As Norrilia.Common.PaverStopResult = Results.PaverStops(SelectedRowIndex)
        ' Converts the stop's X/Y from the results' spatial reference into the map SRS. Location
        ' takes Y first, as latitude. If the conversion fails, the map centre is left unchanged.
        Dim loLocation As LORDATIX.GeoFramework.ScalarResult = LORDATIX.GeoFramework.Projection.ScalarConversion(oResult.X.GetValue(), oResult.Y.GetValue(), Results.SpatialReference, MapVM.MapSRS)
        If loLocation.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
            MapVM.Center = New Location(loLocation.Y, loLocation.X)
        End If
    End Sub
#End Region
#End Region

#Region "Constructors and Destructor"
    Public Sub New(ByVal aMapParentViewModel As MapParentVM, ByVal aoProject As Project, ByVal aoMachine As MachineProject)
        MyBase.New
        _CurrentProject = aoProject
        _CurrentMachineProject = aoMachine
        _MapVM = aMapParentViewModel
        ' Change events stay off while every child view is reconfigured and are turned back on
        ' only after the loop.
        MapVM.SuspendEvents = True

        For Each MapChildVM In MapVM.MapViewModels
            ' 20090821
            MapChildVM.ClusteringEnabled = True
            MapChildVM.ClusterGenerator = New PaverStopClusterGenerator

            MapChildVM.DataSourcesVisibility = Windows.Visibility.Collapsed

            ' hide datasources
            MapChildVM.SelectedDataSource = New LORDATIX.UI.Win.CheckableItemWPF(Of MapChildVM.eSource)(String.Empty, MapChildVM.eSource.Raw)

            ' select current surface
            For Each legend As LegendVM In MapChildVM.LegendsView
                ' If several legends match, the last one wins. If none match, the child keeps its
                ' current legend.
                If legend.Measurement = eDataSource.ThermalProfileIndex AndAlso legend.MachineCategory = eMachineCategory.Paver Then
                    MapChildVM.SelectedLegendVM = legend
                End If
            Next
        Next
        MapVM.SuspendEvents = False
    End Sub
#End Region

#Region "Public Methods"
    Public Sub Update(ByVal aoAnalysis As Norrilia.Common.MachineAnalysis)
        ' Only the entry that holds the thermal profile is read. Both Table and the map markers come from these
        ' results.
        Results = aoAnalysis.OverallResults.GetItem(Norrilia.Readers.eCoverageType.PaverCoverage, Norrilia.Readers.eDataSource.ThermalProfileIndex).ThermalProfile
        ' The old table is disposed before it is replaced, because the grid may still be bound to
        ' it until the setter runs.
        Table?.Dispose()
        ' Coordinates are converted to the project's primary display SRS and values to the machine
        ' project's current units.
        Table = ThermalProfileReports.PaverStopsToTable(Results.PaverStops, Results.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS, CurrentMachineProject.CurrentUnits, True)

        ' update map
        Dim aoDataView As Norrilia.Common.MachineDataView
        'it the only example of a MachineDataView with an index computed that needs to be recomputed as we stay on this sheet
        ' Now when one applies a new filter after viewing alert data, one is left with a filter chip that leads to no alert results
        If aoAnalysis.ModifiedFilterGroup IsNot Nothing Then
            ' A new data view is fetched only when the analysis carries a modified filter group.
            ' Otherwise every child keeps its current data view.
            aoDataView = CurrentMachineProject.ObtainDataView(Norrilia.Readers.eCoverageType.PaverCoverage, aoAnalysis.ModifiedFilterGroup, False, True)
            For Each MapChildVM In MapVM.MapViewModels
                MapChildVM.SelectedDataView = aoDataView
            Next
        End If
        ' Markers are rebuilt on every Update so they stay in step with the new Results.
        CreateMapShapes()
    End Sub

#End Region

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        ' disposedValue makes a second Dispose call do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' The MapParentVM given to the constructor is disposed here, so this object owns
                ' it from construction on.
                MapVM?.Dispose()
                Table?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

#Region "Project Serializing"
    Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As XPath.XPathNavigator)
        Dim LayersNode As XPath.XPathNavigator = Nothing
        ' Map data comes from a separate entry in the project, while the layer settings come from
        ' the element that Write produces.
        Dim ParentNode As XPath.XPathNavigator = aoReader.OpenXPathNavigator("Current Analysis/ViewPaverStops.xml")
        ' With no parent node, LayersNode stays Nothing and MapVM.Read gets only the separate
        ' entry.
        If aoParentNode IsNot Nothing Then LayersNode = aoParentNode.SelectSingleNode("AnalysisPaverStopsVM")
        MapVM.Read(LayersNode, ParentNode)
    End Sub

    Public Overrides Sub Write(aoWriter As XmlWriter)
        ' The element name must match the one Read selects, or the saved layers are not found
        ' again.
        aoWriter.WriteStartElement("AnalysisPaverStopsVM")
        aoWriter.WriteAttributeString("Version", "1")
        MapVM.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub

#End Region


    Public Sub CreateMapShapes()
        ' Clearing first keeps repeated Update calls from stacking duplicate markers.
        MapVM.StaticItems.Clear()

        For Each ps As PaverStopResult In Results.PaverStops
            ' adjust locations so that they match the SRS of the map
            ' Upd in 25.0.1.1. Previously it didn't convert the coordinate system.
            Dim LiConversionResult As LORDATIX.GeoFramework.ScalarResult = Norrilia.Common.Utils.ConvertLocation(ps.RowStopX.GetValue, ps.RowStopY.GetValue, Results.SpatialReference, MapVM.MapSRS)
            ' A stop whose location cannot be converted gets no marker, although it still appears
            ' in Table.
            If LiConversionResult.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
                Dim oPaverStops = New PaverStopVM
                oPaverStops.Location = New Location(LiConversionResult.Y, LiConversionResult.X)
                oPaverStops.Text = ps.Duration.ToString + " min"

                ' The angle points from the stop point (X,Y) to the row stop point
                ' (RowStopX,RowStopY) in source coordinates. Atan2 returns a value from -π to π,
                ' which the next line shifts into 0 to 2π.
                Dim radAngle = Math.Atan2(ps.RowStopY.GetValue - ps.Y.GetValue, ps.RowStopX.GetValue - ps.X.GetValue)
                If radAngle < 0 Then radAngle += (2 * Math.PI)
                Dim degAngle As Double = radAngle * (180 / Math.PI)
                ' Eight 45° sectors, counter-clockwise from +X, choose where the label sits in a
                ' 3×3 grid (row 0 top, column 0 left). For example, dx = -1 and dy = 1 gives 135°,
                ' which lands in the < 157.5 case and places the label Left/Top at row 0, column
                ' 0.
                Select Case degAngle
                    Case < 22.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Right
                        oPaverStops.VerticalAlignment = VerticalAlignment.Center
                        oPaverStops.Row = 1
                        oPaverStops.Column = 2
                    Case < 67.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Right
                        oPaverStops.VerticalAlignment = VerticalAlignment.Top
                        oPaverStops.Row = 0
                        oPaverStops.Column = 2
                    Case < 112.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Center
                        oPaverStops.VerticalAlignment = VerticalAlignment.Top
                        oPaverStops.Row = 0
                        oPaverStops.Column = 1
                    Case < 157.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Left
                        oPaverStops.VerticalAlignment = VerticalAlignment.Top
                        oPaverStops.Row = 0
                        oPaverStops.Column = 0
                    Case < 202.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Left
                        oPaverStops.VerticalAlignment = VerticalAlignment.Center
                        oPaverStops.Row = 1
                        oPaverStops.Column = 0
                    Case < 247.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Left
                        oPaverStops.VerticalAlignment = VerticalAlignment.Bottom
                        oPaverStops.Row = 2
                        oPaverStops.Column = 0
                    Case < 292.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Center
                        oPaverStops.VerticalAlignment = VerticalAlignment.Bottom
                        oPaverStops.Row = 2
                        oPaverStops.Column = 1
                    Case < 337.5
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Right
                        oPaverStops.VerticalAlignment = VerticalAlignment.Bottom
                        oPaverStops.Row = 2
                        oPaverStops.Column = 2
                    ' Angles of 337.5° and above wrap round to the same right-centre placement as
                    ' angles below 22.5°.
                    Case Else
                        oPaverStops.HorizontalAlignment = HorizontalAlignment.Right
                        oPaverStops.VerticalAlignment = VerticalAlignment.Center
                        oPaverStops.Row = 1
                        oPaverStops.Column = 2
                End Select

                Dim minDuration = 15
                Dim maxDuration = 30

                ' Duration is clamped to the range 15–30 to give the diameter. For example, 8
                ' gives 15, 45 gives 30, and 20 stays 20.
                Select Case ps.Duration.GetValue
                    Case < minDuration
                        oPaverStops.Diameter = minDuration
                    Case > maxDuration
                        oPaverStops.Diameter = maxDuration
                    Case Else
                        oPaverStops.Diameter = ps.Duration.GetValue
                End Select

                MapVM.StaticItems.Add(oPaverStops)
            End If
        Next
    End Sub
End Class


#Region "PaverStopMapClass"
''' <summary>
''' Holds the data for one marker, filled in once by CreateMapShapes before it is added to
''' StaticItems. Its properties do not raise change notifications, so later edits would not refresh
''' the map.
''' </summary>
Public NotInheritable Class PaverStopVM
    Property Location As Location
    Property Text As String
    Property HorizontalAlignment As HorizontalAlignment
    Property VerticalAlignment As VerticalAlignment
    Property Diameter As Double
    Property Row As Integer
    Property Column As Integer
End Class
#End Region
