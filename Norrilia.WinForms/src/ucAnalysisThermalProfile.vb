Imports System.Threading

Imports LORDATIX.GeoFramework
Imports LORDATIX.Common.Drawing
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Readers.C
Imports Norrilia.Reports
Imports Norrilia.Reports.C

Imports DevExpress.XtraBars.Ribbon

''' <summary>
''' Draws a thermal profile chart for one machine analysis. Nothing is drawn until the chart raises
''' ChartLoaded, and the profile is redrawn after resizes and legend changes.
''' </summary>
Friend NotInheritable Class ucAnalysisThermalProfile
    Inherits IAnalysisContent

#Region " Properties "

    Private Property DisplaySRS As SpatialReferenceSystem
    Private Property CurrentMachine As MachineProject
    Private Property CurrentAnalysis As MachineAnalysis

    'Whether a chart is currently being drawn.
    Private Property DrawingChart As Boolean
    'Data view used while displaying charts.
    Private Property DataView As MachineDataView
    ''' <summary>
    ''' Set only when results are found; the resize redraw skips drawing while it is Nothing.
    ''' </summary>
    Private moResults As ThermalProfileResults
    'Timer used to initiate chart redrawing when the control is resized.
    Private WithEvents moResizeTimer As New System.Windows.Forms.Timer
    'Whether the chart has finished initializing.
    Private Property ChartLoaded As Boolean
#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Redraws the profile for the visible X range only. CurrentMachine must already be set when
    ''' the chart raises this event.
    ''' </summary>
    Private Sub chartDiagrams_AxisXRangeChanged(ByVal afMin As Double, ByVal afMax As Double) _
        Handles chartDiagrams.AxisXRangeChanged
        ThermalProfileReports.DrawThermalProfile(chartDiagrams.Chart,
                                                 DataView,
                                                 afMin,
                                                 afMax,
                                                 CurrentMachine.DataLegends.ItemByType(eDataSource.ThermalProfileIndex))
    End Sub

    Private Sub chartDiagrams_ChartLoaded() Handles chartDiagrams.ChartLoaded

        'Perform the initial chart drawing.
        ThermalProfileReports.InitializeThermalProfileChart(chartDiagrams.Chart)
        'Indicate that the data can be displayed.
        ChartLoaded = True
        ' UpdateData skips drawing until ChartLoaded is True, so any analysis set before loading
        ' finished is drawn here.
        If CurrentAnalysis IsNot Nothing Then UpdateData()

    End Sub

    'Timer trigger event handler.
    Private Sub moResizeTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles moResizeTimer.Tick

        'Stop the timer to prevent it from ticking repeatedly.
        moResizeTimer.Stop()

        'Proceed only if the chart has finished loading.
        If ChartLoaded Then

            ' Flag the draw so size changes it causes do not restart the timer.
            DrawingChart = True
            If moResults IsNot Nothing Then
                ThermalProfileReports.DrawThermalProfile(chartDiagrams.Chart, DataView, CurrentMachine.DataLegends.ItemByType(eDataSource.ThermalProfileIndex))
            End If
            DrawingChart = False

        End If

        'Perform extensive resizing to make the chart extend to the bounds of the container.
        'UCControl needs to be docked and sized so the control resizes when the ribbon minimises
        Dim loSize As Size = chartDiagrams.Size
        ' Undocking, widening by one pixel and docking again forces a new layout pass, so the
        ' chart fills its container.
        chartDiagrams.SuspendLayout()
        chartDiagrams.Dock = DockStyle.None
        chartDiagrams.Size = loSize
        chartDiagrams.Width += 1
        chartDiagrams.ResumeLayout()
        chartDiagrams.Dock = DockStyle.Fill

    End Sub

    Private Sub ucAnalysisThermalProfile_SizeChanged(ByVal sender As System.Object, _
                                                     ByVal e As System.EventArgs) _
                                                Handles MyBase.SizeChanged

        'When the control is not drawing a chart, and its parent form is not minimised,
        'start the timer, which will initate chart redrawing after the timer elapses.
        If Not DrawingChart Then

            ' Stopping before starting restarts the interval, so a burst of resize events gives a
            ' single redraw after the last one.
            moResizeTimer.Stop()
            ' No redraw is scheduled while the form is minimised or before the control sits on a
            ' form.
            If Me.ParentForm IsNot Nothing AndAlso _
                    Me.ParentForm.WindowState <> FormWindowState.Minimized Then
                moResizeTimer.Start()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Attached in UpdateData. asKey is not used, so any legend change redraws the whole profile
    ''' and refreshes the legend.
    ''' </summary>
    Private Sub DataLegendChangedHandler(ByVal asKey As String)

        ThermalProfileReports.DrawThermalProfile(chartDiagrams.Chart,
                                                 DataView,
                                                 CurrentMachine.DataLegends.ItemByType(eDataSource.ThermalProfileIndex))
        chartDiagrams.ucLegend.UpdateLegend(CurrentMachine, eDataSource.ThermalProfileIndex)

    End Sub

#End Region

    ''' <summary>
    ''' Stops pending resize redraws before releasing the machine.
    ''' </summary>
    Friend Overrides Sub ClearData()

        'Prevent the timer from ticking.
        moResizeTimer.Stop()
        'Wait while the chart is being drawn.
        While DrawingChart
            Thread.Sleep(50)
        End While

        chartDiagrams.ucLegend.UpdateLegend(Nothing, Nothing)
        If CurrentMachine IsNot Nothing Then
            RemoveHandler CurrentMachine.DataLegends.ItemChanged, _
                          AddressOf DataLegendChangedHandler
        End If
        moResults = Nothing
        CurrentMachine = Nothing

    End Sub

    ''' <summary>
    ''' Stores the inputs, builds the data view from the analysis's modified filter group, then
    ''' draws. aoMachine and aoAnalysis must not be Nothing.
    ''' </summary>
    Friend Sub UpdateData(ByVal aoMachine As MachineProject, ByVal aoAnalysis As MachineAnalysis,
                          ByVal aoDisplaySRS As SpatialReferenceSystem)

        'Initialize properties from parameters.
        If CurrentMachine IsNot Nothing Then
            RemoveHandler CurrentMachine.DataLegends.ItemChanged, _
                          AddressOf DataLegendChangedHandler
        End If
        CurrentMachine = aoMachine
        CurrentAnalysis = aoAnalysis
        DisplaySRS = aoDisplaySRS
        DataView = CurrentMachine.ObtainDataView(eCoverageType.Standard, _
                                                 CurrentAnalysis.ModifiedFilterGroup, False, True)

        'Display results.
        UpdateData()

        'If the machine's legends change, the ThermalProfileChart must update.
        RemoveHandler aoMachine.DataLegends.ItemChanged, _
                      AddressOf DataLegendChangedHandler
        ' Removing before adding keeps a single subscription when this is called again with the
        ' same machine. RemoveHandler does nothing if the handler was not attached.
        AddHandler aoMachine.DataLegends.ItemChanged, _
                   AddressOf DataLegendChangedHandler

    End Sub

    ''' <summary>
    ''' Draws the stored analysis. Does nothing until the chart has loaded.
    ''' </summary>
    Friend Sub UpdateData()

        If ChartLoaded Then

            ' SingleOrDefault throws if more than one overall result carries a thermal profile. If
            ' none does, drawing is skipped and only the legend is updated.
            Dim loResults As AnalysisResults = CurrentAnalysis.OverallResults.
                                               SingleOrDefault(Function(item) item.ThermalProfile IsNot Nothing)
            If loResults IsNot Nothing Then

                'Display results.
                moResults = loResults.ThermalProfile
                ' Flag the draw so resizes during it do not schedule another redraw.
                DrawingChart = True
                ' DrawChart runs before DrawThermalProfile here. The resize and legend handlers
                ' call only DrawThermalProfile.
                ThermalProfileReports.DrawChart(chartDiagrams.Chart, DataView, loResults.ThermalProfile, DisplaySRS, CurrentMachine.CurrentUnits)
                ThermalProfileReports.DrawThermalProfile(chartDiagrams.Chart, DataView, CurrentMachine.DataLegends.ItemByType(eDataSource.ThermalProfileIndex))
                DrawingChart = False

            End If

            'Update the chart legend.
            chartDiagrams.ucLegend.UpdateLegend(CurrentMachine, eDataSource.ThermalProfileIndex)

            chartDiagrams.ucLegend.UpdateLegend(CurrentMachine, eDataSource.ThermalProfileIndex)
        End If
    End Sub

    Friend Overrides Sub Hide()
        MyBase.Hide()
    End Sub

    Friend Sub Show()
        Me.Visible = True
    End Sub

End Class
