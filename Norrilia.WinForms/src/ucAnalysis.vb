' Hosts every analysis result page in one panel and shows exactly the page that matches the view
' model's current selection. The constructor builds one instance of each page, docks it and hides
' it. Show, UpdateData and the view model's PropertyChanged events all lead to ShowSelectedView,
' which picks a page by the runtime type of the selected view model and fills it with the machine,
' analysis and sublots named by the navigation tag. UpdateViewModel must supply the view model
' before UpdateData, Show or a click on the Analyze button, because those use it without a null
' check. The Analyze button runs the project analysis on a worker thread behind a status window
' and rebuilds the navigation when the analysis completes.
Option Explicit On
Option Strict On

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports LORDATIX.UI.Win
Partial Friend NotInheritable Class ucAnalysis
    Inherits IContentControl

#Region "Members"

    ''' <summary>
    ''' Navigation tree placed in hostNavigation; its DataContext is the AnalysisVM, set in
    ''' UpdateViewModel and cleared in ClearData.
    ''' </summary>
    Private ReadOnly Property Navigation As AnalysisNavigationV
    Private ReadOnly Property moFormOverall As ucAnalysisOverall
    Private ReadOnly Property moFormCoverage As ucAnalysisCoverage
    Private ReadOnly Property moFormSublotDetails As AnalysisResultsSublotOneDataV
    Private ReadOnly Property moFormPaverStop As ucAnalysisPaverStop
    Private ReadOnly Property moFormThermalProfile As ucAnalysisThermalProfile
    Private ReadOnly Property moFormSublotSummary As AnalysisResultsSublotAllDataV
    ''' <summary>
    ''' Empty page shown when the view model has no selection, so the panel never shows stale
    ''' results.
    ''' </summary>
    Private ReadOnly Property moFormBlank As IAnalysisContent
    Private ReadOnly Property MachineSetup As ucAnalysisSetup
    Private ReadOnly Property QualityControlSublotsV As QCSublotsContainerV
    Private ReadOnly Property AnalysisSetupContainerWF As AnalysisSetupContainer
    Private ReadOnly Property AnalysisSublotsCoverageWF As AnalysisResultsSublotCoverageV
    Private ReadOnly Property OverallCompactionCurvesContainer As AnalysisWpfContentV
    Private ReadOnly Property SpecTargetSingleContainer As AnalysisWpfContentV
    Private ReadOnly Property SpecTargetThermalContainer As AnalysisWpfContentV
    Private ReadOnly Property DataSpecCompactorContainer As AnalysisWpfContentV
    Private ReadOnly Property DataSpecSingleContainer As AnalysisWpfContentV
    Private ReadOnly Property FilterReviewContainer As FilterReviewContainer
    Private ReadOnly Property DataLotTemperatureContainer As AnalysisWpfContentV
    Private ReadOnly Property LiftTemperatureContainer As AnalysisWpfContentV
    Private ReadOnly Property AllSublotsTemperatureContainer As AnalysisWpfContentV
    ''' <summary>
    ''' Project whose results are shown; UpdateData compares it by reference to decide whether the
    ''' pages must be cleared first.
    ''' </summary>
    Private Property CurrentProject As Project
    ''' <summary>
    ''' Set only through UpdateViewModel; its CanAnalyze and SelectedViewModel changes drive the
    ''' button state and the visible page.
    ''' </summary>
    Private Property ViewModel As AnalysisVM

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates one page of each kind and reuses it for every later selection, so switching views
    ''' refreshes an existing control rather than building a new one.
    ''' </summary>
    Public Sub New
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        ' Navigation Tree
        Me._Navigation = New AnalysisNavigationV
        ' The navigation tree has no DataContext yet; it gets the view model later, in
        ' UpdateViewModel.
        Me.hostNavigation.Child = Me.Navigation

        ' Replacing the instance held by the WithEvents field moves the Handles
        ' tbbAnalyze.ItemClick wiring onto this new button; Initialize adds it to the ribbon
        ' later.
        tbbAnalyze = New BarButtonItem
        tbbAnalyze.CausesValidation = True
        tbbAnalyze.LargeGlyph = Utils.LoadResourceAsImage("AnalysisRun_32.png")

        'Blank Control.
        Me._moFormBlank = New IAnalysisContent
        ' AddContent hides each page, so nothing is visible until ShowSelectedView chooses one.
        Me.AddContent(Me.moFormBlank)

        'Analysis setup
        Me._AnalysisSetupContainerWF = New AnalysisSetupContainer
        Me.AddContent(Me.AnalysisSetupContainerWF)

        'Machine Setup.
        Me._MachineSetup = New ucAnalysisSetup
        Me.AddContent(Me.MachineSetup)

        'Overall.
        Me._moFormOverall = New ucAnalysisOverall
        Me.AddContent(Me.moFormOverall)

        'Coverage.
        Me._moFormCoverage = New ucAnalysisCoverage
        Me.AddContent(Me.moFormCoverage)

        'Thermal Profile.
        Me._moFormThermalProfile = New ucAnalysisThermalProfile
        Me.AddContent(Me.moFormThermalProfile)

        'Paver Stop.
        Me._moFormPaverStop = New ucAnalysisPaverStop
        Me.AddContent(Me.moFormPaverStop)

        'Sublot Summary.
        Me._moFormSublotSummary = New AnalysisResultsSublotAllDataV
        Me.AddContent(Me.moFormSublotSummary)

        'Sublot Details.
        Me._moFormSublotDetails = New AnalysisResultsSublotOneDataV
        Me.AddContent(Me.moFormSublotDetails)

        'Sublot Parameter Coverage.
        Me._AnalysisSublotsCoverageWF = New AnalysisResultsSublotCoverageV
        Me.AddContent(AnalysisSublotsCoverageWF)

        'Lot Temperature.
        Me._DataLotTemperatureContainer = New AnalysisWpfContentV
        ' Each WPF view is wrapped in an AnalysisWpfContentV before it is added; ShowSelectedView
        ' later hands the matching view model to the wrapper through UpdateData.
        Me.DataLotTemperatureContainer.Initialize(New AnalysisDataLotTemperatureV)
        Me.AddContent(Me.DataLotTemperatureContainer)

        'Lift Temperature.
        Me._LiftTemperatureContainer = New AnalysisWpfContentV
        Me.LiftTemperatureContainer.Initialize(New AnalysisLiftTemperatureV)
        Me.AddContent(Me.LiftTemperatureContainer)

        'Quality Control Sublots.
        Me._QualityControlSublotsV = New QCSublotsContainerV
        Me.AddContent(Me.QualityControlSublotsV)

        'Compaction Curves.
        Me._OverallCompactionCurvesContainer = New AnalysisWpfContentV
        Me.OverallCompactionCurvesContainer.Initialize(New AnalysisCompactionCurvesV)
        Me.AddContent(Me.OverallCompactionCurvesContainer)

        'Spec Target single.
        Me._SpecTargetSingleContainer = New AnalysisWpfContentV
        Me.SpecTargetSingleContainer.Initialize(New SpecTargetV)
        Me.AddContent(Me.SpecTargetSingleContainer)

        'Spec Single Compactor (DataspecV Compactor Binding)
        Me._DataSpecCompactorContainer = New AnalysisWpfContentV
        Me.DataSpecCompactorContainer.Initialize(New DataSpecSingleCompactorV)
        Me.AddContent(Me.DataSpecCompactorContainer)

        'DataSpec single
        Me._DataSpecSingleContainer = New AnalysisWpfContentV
        Me.DataSpecSingleContainer.Initialize(New DataSpecV)
        Me.AddContent(Me.DataSpecSingleContainer)

        'Spec Target Thermal Profiler
        Me._SpecTargetThermalContainer = New AnalysisWpfContentV
        Me.SpecTargetThermalContainer.Initialize(New DataSpecThermalProfilerTemperatureV)
        Me.AddContent(Me.SpecTargetThermalContainer)

        'Alternative Filter Review
        Me._FilterReviewContainer = New FilterReviewContainer
        ' FilterReviewContainer wraps its WPF view in the same way as the AnalysisWpfContentV
        ' pages, but through its own container type.
        Me.FilterReviewContainer.Initialize(New FilterReviewV)
        Me.AddContent(Me.FilterReviewContainer)

        ' All Sublots Temperature
        Me._AllSublotsTemperatureContainer = New AnalysisWpfContentV
        Me.AllSublotsTemperatureContainer.Initialize(New AllSublotsTemperatureV)
        Me.AddContent(Me.AllSublotsTemperatureContainer)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' All pages fill the whole panel and overlap, so starting them hidden leaves the choice of the
    ''' visible page to ShowSelectedView.
    ''' </summary>
    Private Sub AddContent(ByVal aoContent As UserControl)
        aoContent.Dock = DockStyle.Fill
        aoContent.Visible = False
        Me.pnlContent.Controls.Add(aoContent)
    End Sub

#End Region

#Region "IContentControl methods"

    ''' <summary>
    ''' Adds a non-collapsible group to the first ribbon page and keeps it hidden until Show. The
    ''' button must be registered in the ribbon's Items before it is linked into the group.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal aoRibbon As RibbonControl)
        ' Add Analysis view to the ribbon.
        RibbonPageGroup.AllowMinimize = False
        RibbonPageGroup.ShowCaptionButton = False
        RibbonPageGroup.Text = Strings.ViewAnalysis
        RibbonPageGroup.Visible = False

        aoRibbon.Pages(0).Groups.Add(RibbonPageGroup)
        aoRibbon.Items.Add(Me.tbbAnalyze)
        RibbonPageGroup.ItemLinks.Add(Me.tbbAnalyze)
    End Sub

    Public Overrides Sub Hide()
        RibbonPageGroup.Visible = False
        ' The loop casts each control to IAnalysisContent, so every control placed in pnlContent
        ' must derive from it. It runs before this control is hidden, while the shown page still
        ' reports Visible.
        For Each loForm As IAnalysisContent In Me.pnlContent.Controls
            If loForm.Visible Then
                loForm.Hide()
            End If
        Next
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Makes the ribbon group and this control visible, then refreshes the current page so it
    ''' reflects the latest selection.
    ''' </summary>
    Public Overrides Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
        RibbonPageGroup.Visible = True
        Me.Visible = True

        Me.ShowSelectedView()
    End Sub

    Public Overrides Sub SetLanguage()
        Me.tbbAnalyze.Caption = Strings.Analyze
    End Sub

    ''' <summary>
    ''' Does nothing when no project is loaded. Otherwise it drops the project, clears every page in
    ''' the panel and detaches the navigation tree from the view model.
    ''' </summary>
    Public Overrides Sub ClearData()
        If Not CurrentProject Is Nothing Then
            CurrentProject = Nothing
            For Each loContentControl As IAnalysisContent In Me.pnlContent.Controls
                loContentControl.ClearData()
            Next
            Navigation.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' When the project reference changes, including to or from Nothing, the old results are
    ''' cleared first. When the same project is passed again, the pages keep their data and are only
    ''' refreshed. The view model is updated in both cases, and results are loaded only when a
    ''' project is present.
    ''' </summary>
    Public Overrides Sub UpdateData(ByVal aoProject As Project)
        If Not Me.CurrentProject Is aoProject Then
            Me.ClearData()
            Me.CurrentProject = aoProject
        End If

        Me.ViewModel.Update()

        If Not Me.CurrentProject Is Nothing Then
            Me.LoadResults()
            Me.ShowSelectedView()
            Me.SetLanguage()
            Me.SetAnalyzeState()
        End If
    End Sub

    ''' <summary>
    ''' Ready is False only while CreateNavigation rebuilds the navigation from the current
    ''' analyses.
    ''' </summary>
    Private Sub LoadResults()
        Me.Ready = False
        Me.ViewModel.CreateNavigation()
        Me.Ready = True
    End Sub

    ''' <summary>
    ''' Matches the selected view model by its exact runtime type, so a subclass of a listed view
    ''' model type matches no Case. Each Case either passes the project, machine and analysis
    ''' straight to its page, or first updates the view model and then binds it to the page.
    ''' </summary>
    Private Sub ShowSelectedView()
        Dim loMachine As MachineProject = Nothing
        Dim loFormToShow As IAnalysisContent = Nothing

        If Me.ViewModel.SelectedViewModel Is Nothing Then
            ' No data
            loFormToShow = Me.moFormBlank
        Else
            ' The tag of the selected navigation item names the machine category, analysis key,
            ' sublots key and measurement that the chosen page uses.
            Dim loTag As AnalysisNavigationKey = ViewModel.SelectedNavigation.Tag
            Dim loAnalysis As MachineAnalysis = Nothing
            ' When the category is Unknown, loMachine stays Nothing, so the AnalysisKey lookup
            ' below is reached only for tags that name a known machine type.
            If loTag.MachineType <> eMachineCategory.Unknown Then
                loMachine = Me.ViewModel.MachineAnalyses(loTag.MachineType).SelectedMachineProject
            End If
            ' When AnalysisKey is empty, loAnalysis stays Nothing; the coverage, paver stop and
            ' thermal profile pages then receive Nothing as the analysis.
            If Not String.IsNullOrEmpty(loTag.AnalysisKey) Then
                loAnalysis = loMachine.Analyses(loTag.AnalysisKey)
            End If
            Select Case Me.ViewModel.SelectedViewModel.GetType()
                Case GetType(AnalysisCoverageVM)
                    'Update the binding.
                    Me.moFormCoverage.UpdateData(Me.CurrentProject, loMachine, loAnalysis)
                    'This is the form to show.
                    loFormToShow = Me.moFormCoverage
                Case GetType(AnalysisMachineSetupVM)
                    'Update the binding.
                    Me.MachineSetup.UpdateData(CType(Me.ViewModel.SelectedViewModel, AnalysisMachineSetupVM))
                    'This is the form to show.
                    loFormToShow = Me.MachineSetup
                Case GetType(AnalysisOverallVM)
                    'Update the binding.
                    Me.moFormOverall.UpdateData(loTag.Measurement, Me.CurrentProject, loMachine, loTag.AnalysisKey)
                    'This is the form to show.
                    loFormToShow = Me.moFormOverall
                Case GetType(AnalysisPaverStopsVM)
                    Dim loViewModel As AnalysisPaverStopsVM = CType(Me.ViewModel.SelectedViewModel, AnalysisPaverStopsVM)
                    loViewModel.Update(loAnalysis)
                    'Update the binding.
                    Me.moFormPaverStop.ViewModel = loViewModel
                    Me.moFormPaverStop.UpdateData()
                    'This is the form to show.
                    loFormToShow = Me.moFormPaverStop
                Case GetType(AnalysisSetupVM)
                    Dim loViewModel As AnalysisSetupVM = CType(Me.ViewModel.SelectedViewModel, AnalysisSetupVM)
                    loViewModel.UpdateData()
                    AnalysisSetupContainerWF.UpdateData(loViewModel)
                    loFormToShow = Me.AnalysisSetupContainerWF
                Case GetType(AnalysisSublotsAllDataVM)
                    Dim loViewModel As AnalysisSublotsAllDataVM = CType(Me.ViewModel.SelectedViewModel, AnalysisSublotsAllDataVM)
                    ' The sublots pages index loAnalysis.Sublots by the tag's SublotsKey, so their
                    ' navigation items must carry both an analysis key and a sublots key.
                    loViewModel.Update(loAnalysis.Sublots(loTag.SublotsKey))
                    Me.moFormSublotSummary.UpdateData(loViewModel)
                    loFormToShow = Me.moFormSublotSummary
                Case GetType(AnalysisSublotsOneDataVM)
                    Dim loViewModel As AnalysisSublotsOneDataVM = CType(Me.ViewModel.SelectedViewModel, AnalysisSublotsOneDataVM)
                    loViewModel.Update(loAnalysis.Sublots(loTag.SublotsKey), loTag.Measurement)
                    Me.moFormSublotDetails.UpdateData(loViewModel)
                    loFormToShow = Me.moFormSublotDetails

                Case GetType(AnalysisSublotsCoverageVM)
                    Dim loViewModel As AnalysisSublotsCoverageVM = CType(Me.ViewModel.SelectedViewModel, AnalysisSublotsCoverageVM)
                    loViewModel.Update(loAnalysis.Sublots(loTag.SublotsKey), loTag.Measurement)
                    Me.AnalysisSublotsCoverageWF.UpdateData(loViewModel)
                    loFormToShow = Me.AnalysisSublotsCoverageWF
                Case GetType(AnalysisThermalProfileVM)
                    ' The thermal profile is drawn in the project's primary display SRS.
                    Me.moFormThermalProfile.UpdateData(loMachine, loAnalysis, CurrentProject.DisplaySRS.PrimarySRS)
                    loFormToShow = Me.moFormThermalProfile
                Case GetType(QCSublotsVM)
                    Dim loViewModel As QCSublotsVM = CType(Me.ViewModel.SelectedViewModel, QCSublotsVM)
                    ' Quality control sublots combine the machine's analysis settings with the
                    ' selected sublots.
                    loViewModel.UpdateData(loMachine.AnalysisSettings, loAnalysis.Sublots(loTag.SublotsKey))
                    Me.QualityControlSublotsV.UpdateData(loViewModel)
                    loFormToShow = Me.QualityControlSublotsV
                Case GetType(AnalysisCompactionCurvesVM)
                    Dim loViewModel As AnalysisCompactionCurvesVM = CType(Me.ViewModel.SelectedViewModel, AnalysisCompactionCurvesVM)
                    loViewModel.UpdateData(loMachine, loAnalysis.OverallResults)
                    Me.OverallCompactionCurvesContainer.UpdateData(loViewModel)
                    loFormToShow = Me.OverallCompactionCurvesContainer
                Case GetType(DataSpecSingleCompactorVM)
                    Dim loEdit As DataSpecIcmv = Nothing
                    ' TryGetValue leaves loEdit as Nothing when the measurement has no
                    ' specification, and that Nothing is passed on to the view model.
                    loMachine.AnalysisSettings.Specification.TryGetValue(loTag.Measurement, loEdit)
                    Dim loViewModel As DataSpecSingleCompactorVM = CType(Me.ViewModel.SelectedViewModel, DataSpecSingleCompactorVM)
                    loViewModel.UpdateData(loEdit)
                    Me.DataSpecCompactorContainer.UpdateData(loViewModel)
                    loFormToShow = Me.DataSpecCompactorContainer
                Case GetType(DataSpecVM)
                    Dim loEdit As DataSpec = Nothing
                    loMachine.AnalysisSettings.Specification.TryGetValue(loTag.Measurement, loEdit)
                    Dim loViewModel As DataSpecVM = CType(Me.ViewModel.SelectedViewModel, DataSpecVM)
                    loViewModel.UpdateData(loEdit)
                    Me.DataSpecSingleContainer.UpdateData(loViewModel)
                    loFormToShow = Me.DataSpecSingleContainer
                Case GetType(DataSpecThermalProfilerTemperatureVM)
                    ' Refresh is called through the base view model reference without a cast, and
                    ' the same reference is then bound to the container.
                    ViewModel.SelectedViewModel.Refresh
                    Me.SpecTargetThermalContainer.UpdateData(Me.ViewModel.SelectedViewModel)
                    loFormToShow = Me.SpecTargetThermalContainer
                Case GetType(FilterReviewVM)
                    Dim loViewModel As FilterReviewVM = CType(Me.ViewModel.SelectedViewModel, FilterReviewVM)
                    loViewModel.UpdateData()
                    Me.FilterReviewContainer.UpdateData(loViewModel)
                    loFormToShow = FilterReviewContainer
                ' The temperature pages bind their view models without an update call here.
                Case GetType(AnalysisDataLotTemperatureVM)
                    Dim loViewModel As AnalysisDataLotTemperatureVM = CType(Me.ViewModel.SelectedViewModel, AnalysisDataLotTemperatureVM)
                    Me.DataLotTemperatureContainer.UpdateData(loViewModel)
                    loFormToShow = DataLotTemperatureContainer
                Case GetType(AnalysisLiftTemperatureVM)
                    Dim loViewModel As AnalysisLiftTemperatureVM = CType(Me.ViewModel.SelectedViewModel, AnalysisLiftTemperatureVM)
                    Me.LiftTemperatureContainer.UpdateData(loViewModel)
                    loFormToShow = LiftTemperatureContainer
                Case GetType(AllSublotsTemperatureVM)
                    Dim loViewModel As AllSublotsTemperatureVM = CType(Me.ViewModel.SelectedViewModel, AllSublotsTemperatureVM)
                    Me.AllSublotsTemperatureContainer.UpdateData(loViewModel)
                    loFormToShow = Me.AllSublotsTemperatureContainer
            End Select
        End If

        ' Hide all other control.
        For Each loForm As IAnalysisContent In Me.pnlContent.Controls
            ' Hiding every other page first means at most one filled page is visible at a time;
            ' without it, the overlapping pages' z-order would decide what the user sees.
            If Not loForm Is loFormToShow Then
                loForm.Hide()
            End If
        Next

        ' Show the current control.
        loFormToShow.Show()
    End Sub

    ''' <summary>
    ''' Mirrors the view model's CanAnalyze onto the ribbon button; it is called after loading and
    ''' whenever CanAnalyze changes.
    ''' </summary>
    Private Sub SetAnalyzeState()
        Me.tbbAnalyze.Enabled = Me.ViewModel.CanAnalyze
    End Sub

    ''' <summary>
    ''' CType throws InvalidCastException when aoViewModel is another ContentVM type, while Nothing
    ''' passes through. The navigation tree is bound even when the view model is Nothing, but the
    ''' handler is attached only to a real view model.
    ''' </summary>
    Public Overrides Sub UpdateViewModel(ByVal aoViewModel As ContentVM)
        Me.ViewModel = CType(aoViewModel, AnalysisVM)
        If Not Me.ViewModel Is Nothing Then
            AddHandler Me.ViewModel.PropertyChanged, AddressOf ViewModelPropertyChangedHandler
        End If
        Me.Navigation.DataContext = Me.ViewModel
    End Sub

#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Property names are compared as literal strings, and changes to any other property are
    ''' ignored.
    ''' </summary>
    Private Sub ViewModelPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "CanAnalyze"
                Me.SetAnalyzeState()
            Case "SelectedViewModel"
                Me.ShowSelectedView()
        End Select
    End Sub

#End Region

#Region "Async event handlers"

    ''' <summary>
    ''' The telemetry activity spans the whole click, including the awaited analysis and the message
    ''' boxes that follow.
    ''' </summary>
    Private Async Sub tbbAnalyze_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles tbbAnalyze.ItemClick
        Using loHolder = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(ucAnalysis)}.{NameOf(tbbAnalyze_ItemClick)}")
            Dim loAnalyzer = New ProjectAnalyzer
            Dim loResult As AnalysisStatus
            ' The token source is passed to the status view model and disposed only after the
            ' analysis task has finished and the status window is hidden.
            Using loSource As CancellationTokenSource = New CancellationTokenSource
                Using loStatusVM As New StatusVM(loSource)
                    loStatusVM.Message = Strings.Analyzing
                    Dim loStatus As New StatusV() With {
                        .DataContext = loStatusVM,
                        .OwnerForm = Me.ParentForm
                    }
                    loStatus.Show()
                    ' ConfigureAwait(True) resumes on the UI thread, so HideForm, the message
                    ' boxes and LoadResults touch controls on the thread that owns them.
                    ' CurrentProject is read on the worker thread when the lambda runs.
                    loResult = Await Task.Run(Function() loAnalyzer.Analyze(CurrentProject, loSource.Token)).ConfigureAwait(True)
                    loStatus.HideForm()
                End Using
            End Using
            ' Failed and NoData results each show a warning, Completed rebuilds the navigation and
            ' the button state, and any other status leaves the view as it was.
            If loResult.Status = eAnalysisStatus.Failed Then
                WindowsUtils.ShowMessageBox(Me.ParentForm, Strings.ErrorAnalysisFailed, Strings.AppName, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
            ElseIf loResult.Status = eAnalysisStatus.NoData Then
                WindowsUtils.ShowMessageBox(Me.ParentForm, Strings.ErrorNoFilteredData, Strings.AppName, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
            ElseIf loResult.Status = eAnalysisStatus.Completed Then
                Me.LoadResults()
                Me.SetAnalyzeState()
            End If
        End Using
    End Sub

#End Region

End Class
