' Builds the analysis navigation tree for a project and keeps one MachineAnalysisVM per machine
' category that has processed files. The constructor subscribes to filter group, machine
' collection, project settings and per-machine analysis, imported file and settings events. Those
' handlers rebuild the tree on the UI dispatcher, recompute CanAnalyze, or call Update when a
' machine's imported files become empty. Selecting a node replaces SelectedViewModel, and filter
' review and results nodes hand their key to the matching machine view model. Dispose removes the
' project and per-machine subscriptions and disposes the machine view models.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Common.Array
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent.Map
Imports LORDATIX
Imports LORDATIX.Collections
Imports GalaSoft.MvvmLight.Command
Imports LORDATIX.Functions
Imports System.Windows


Public NotInheritable Class AnalysisVM
    Inherits ContentVM
    Implements IDisposable

#Region "  Private Member Variables  "


    Private ReadOnly _MapParentFactory As MapParentViewModelFactory
    Private _CurrentProject As Project
    Private _Navigation As ObservableCollection(Of AnalysisNavigationNode)
    ''' <summary>
    ''' Keyed by machine category, so each category holds at most one machine view model. Update
    ''' fills it with Dictionary.Add, which requires machine projects that have processed files to
    ''' have distinct categories.
    ''' </summary>
    Private _MachineAnalyses As Dictionary(Of Readers.eMachineCategory, MachineAnalysisVM)
    ''' <summary>
    ''' Backing field for CanAnalyze, set through the property by UpdateCanAnalyze.
    ''' </summary>
    Private mbCanAnalyze As Boolean
    Private mSelectedNavigation As analysisNavigationNode
    Private mSelectedViewModel As ContentVM

#End Region

#Region "  Private Properties  "

    Private Property CurrentProject() As Project
        Get
            Return _CurrentProject
        End Get
        Set(ByVal value As Project)
            _CurrentProject = value
        End Set
    End Property

#End Region

#Region "  Public Properties  "

    Public ReadOnly Property Navigation() As ObservableCollection(Of AnalysisNavigationNode)
        Get
            Return _Navigation
        End Get
    End Property

    Public ReadOnly Property MachineAnalyses() As Dictionary(Of Readers.eMachineCategory, MachineAnalysisVM)
        Get
            Return _MachineAnalyses
        End Get
    End Property
    Public Property CanAnalyze() As Boolean
        Get
            Return mbCanAnalyze
        End Get
        Set(value As Boolean)
            SetProperty(mbCanAnalyze, value, NameOf(CanAnalyze))
        End Set
    End Property

    Public Property SelectedNavigation() As analysisNavigationNode
        Get
            Return mSelectedNavigation
        End Get
        Set(value As analysisNavigationNode)
            ' The selected view model is rebuilt only when SetProperty returns True.
            If SetProperty(mSelectedNavigation, value, NameOf(SelectedNavigation)) Then
                UpdateSelectedVM()
            End If
        End Set
    End Property

    Public Property SelectedViewModel() As ContentVM
        Get
            Return mSelectedViewModel
        End Get
        Private Set(value As ContentVM)
            mSelectedViewModel = value
            RaisePropertyChanged(NameOf(SelectedViewModel))
        End Set
    End Property

#End Region

#Region "  Constructor, Disposers, Default Settings  "

    Private Sub FilterGroupChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a filter group rename rebuilds the tree; changes to other group properties are
        ' ignored.
        If e.PropertyName = NameOf(FilterGroup.Name) Then CreateNavigationWrapper()
    End Sub

    Private Sub ProjectAnalysisSettingsChangedHandler(sender As ProjectAnalysisSettings, e As System.ComponentModel.PropertyChangedEventArgs)
        ' A validity change affects only the analyze state, while a change to the selected
        ' machines rebuilds the tree, because the Setup and Results children are built from
        ' SelectedMachines.
        If e.PropertyName = NameOf(sender.IsValid) Then
            UpdateCanAnalyze()
        ElseIf e.PropertyName = NameOf(sender.SelectedMachines) Then
            CreateNavigationWrapper()
        End If
    End Sub

    Private Sub MachineAnalysisSettingsChangedHandler(sender As MachineAnalysisSettings, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(sender.IsValid) Then
            UpdateCanAnalyze()
        End If
    End Sub

    Private Sub MachinesCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Only Add actions are handled. New machines get the same three subscriptions the
        ' constructor attaches to existing ones; other actions are ignored.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each asNewItems As MachineProject In e.NewItems
                AddHandler asNewItems.Analyses.CollectionChanged, AddressOf Analyses_CollectionChanged
                AddHandler asNewItems.ImportedFiles.CollectionChanged, AddressOf ImportedFilesCollectionChanged
                AddHandler asNewItems.AnalysisSettings.PropertyChanged, AddressOf MachineAnalysisSettingsChangedHandler
            Next
        End If
    End Sub

    Private Sub ImportedFilesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' The sender is cast to ICollection, so the event source must implement it. Update runs
        ' only when the list has become empty, for example after all of a machine's imported files
        ' are cleared.
        If CType(sender, System.Collections.ICollection).Count = 0 Then Update()
    End Sub


    Private Sub Analyses_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Added or remove analyses so force update to Reports navigation
        CreateNavigationWrapper()
        UpdateCanAnalyze()
    End Sub

    Private Sub AnalysisMeasurementsChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Checked" Then CreateNavigationWrapper()
    End Sub

    Private Sub MachineCheckChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Unlike the other handlers, it calls CreateNavigation directly rather than through the
        ' dispatcher wrapper.
        CreateNavigation()
    End Sub

    Public Sub New(aMapParentFactory As MapParentViewModelFactory, aoProject As Project)
        _MapParentFactory = aMapParentFactory
        CurrentProject = aoProject

        ' Both collections must exist before Update, which fills the dictionary and then clears
        ' and refills Navigation.
        _Navigation = New ObservableCollection(Of AnalysisNavigationNode)()
        _MachineAnalyses = New Dictionary(Of eMachineCategory, MachineAnalysisVM)()

        ' Update and UpdateCanAnalyze run before the handlers below are attached, so building the
        ' initial state raises no callbacks into this object.
        Update()

        UpdateCanAnalyze()

        AddHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupChangedHandler
        AddHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachinesCollectionChangedHandler
        AddHandler CurrentProject.ProjectAnalysisSettings.PropertyChanged, AddressOf ProjectAnalysisSettingsChangedHandler
        For Each aoMachine As MachineProject In CurrentProject.MachineProjects
            AddHandler aoMachine.Analyses.CollectionChanged, AddressOf Analyses_CollectionChanged
            AddHandler aoMachine.ImportedFiles.CollectionChanged, AddressOf ImportedFilesCollectionChanged
            AddHandler aoMachine.AnalysisSettings.PropertyChanged, AddressOf MachineAnalysisSettingsChangedHandler
        Next
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Private disposedValue As Boolean

    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clears the data of the displayed child view model before the event handlers are
                ' detached.
                If SelectedViewModel IsNot Nothing Then SelectedViewModel.ClearData()

                RemoveHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupChangedHandler
                RemoveHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachinesCollectionChangedHandler
                RemoveHandler CurrentProject.ProjectAnalysisSettings.PropertyChanged, AddressOf ProjectAnalysisSettingsChangedHandler

                For Each aoMachine As MachineProject In CurrentProject.MachineProjects
                    RemoveHandler aoMachine.Analyses.CollectionChanged, AddressOf Analyses_CollectionChanged
                    RemoveHandler aoMachine.ImportedFiles.CollectionChanged, AddressOf ImportedFilesCollectionChanged
                    RemoveHandler aoMachine.AnalysisSettings.PropertyChanged, AddressOf MachineAnalysisSettingsChangedHandler
                Next

                ' Each machine view model is disposed and its project's analyses handler detached
                ' before the dictionary is emptied.
                For Each aoAnalysis As MachineAnalysisVM In MachineAnalyses.Values
                    aoAnalysis.Dispose()
                    RemoveHandler aoAnalysis.SelectedMachineProject.Analyses.CollectionChanged, AddressOf Analyses_CollectionChanged
                Next
                MachineAnalyses.Clear()
            End If

            ' This flag makes later Dispose calls do nothing.
            disposedValue = True
        End If
    End Sub

#End Region

#Region "  Read and Write Methods  "
    ' ContentVM
    Public Overrides Sub Read(ByVal aoReader As IProjectReader2, ByVal aoParentNode As XPathNavigator)
        ' A missing parent node returns early; otherwise the Analysis child, the element Write
        ' emits, is selected.
        If aoParentNode Is Nothing Then Return

        ' Read Analysis node
        Dim oNode As XPathNavigator
        oNode = aoParentNode.SelectSingleNode("Analysis")
    End Sub

    ' ContentVM
    Public Overrides Sub Write(ByVal aoWriter As XmlWriter)

        ' Write the analysis navigation node
        aoWriter.WriteStartElement("Analysis")
        ' The element carries only a Version attribute and has no children.
        aoWriter.WriteAttributeString("Version", "1")

        aoWriter.WriteEndElement() '  analysis

    End Sub

#End Region

#Region "  Public Functions  "

    Private Sub UpdateSelectedVM()
        ' With no selection, the old view model is dropped without ClearData being called.
        If SelectedNavigation Is Nothing Then SelectedViewModel = Nothing : Exit Sub

        Dim loKey As AnalysisNavigationKey = SelectedNavigation.Tag
        Select Case loKey.NavigationLevel
            Case AnalysisNavigationLevel.Setup
                ' Each Setup selection creates a new AnalysisSetupVM without clearing the previous
                ' view model.
                SelectedViewModel = New AnalysisSetupVM(CurrentProject)
            Case AnalysisNavigationLevel.None
                If SelectedViewModel IsNot Nothing Then SelectedViewModel.ClearData()
                SelectedViewModel = Nothing
            Case AnalysisNavigationLevel.FilterReview
                If SelectedViewModel IsNot Nothing Then SelectedViewModel.ClearData()
                ' The top Filter Review node has category None and so shows nothing. Its
                ' per-machine children carry the category used for the lookup below.
                If loKey.MachineType = eMachineCategory.None Then SelectedViewModel = Nothing : Exit Sub

                ' The indexer throws if the category has no machine view model. Filter review
                ' children are built from MachineAnalyses itself, so their keys are present when
                ' the tree is built.
                SelectedViewModel = MachineAnalyses(loKey.MachineType).CreateViewModel(SelectedNavigation.Tag)

            ' Covers Results and any other level. The full navigation key goes to the machine view
            ' model to choose the concrete view.
            Case Else
                If SelectedViewModel IsNot Nothing Then SelectedViewModel.ClearData()
                If loKey.MachineType = eMachineCategory.None Then SelectedViewModel = Nothing : Exit Sub

                SelectedViewModel = MachineAnalyses(loKey.MachineType).CreateViewModel(SelectedNavigation.Tag)

        End Select
    End Sub

    Public Sub Update()
        ' The count comparison decides between a full rebuild and an in-place update. For example,
        ' with 3 machine projects of which 2 have processed files, the dictionary holds 2 entries,
        ' 2 differs from 3, and every call rebuilds all machine view models.
        If _MachineAnalyses.Count <> CurrentProject.MachineProjects.Count Then
            ' Dispose of existing machine VM's
            For Each aoVM As MachineAnalysisVM In _MachineAnalyses.Values
                aoVM.Dispose()
            Next
            _MachineAnalyses.Clear()

            ' Add new machines
            For Each aoMachineProject As MachineProject In CurrentProject.MachineProjects.Where(Function(item) item.ProcessedFiles.Count > 0)
                Dim oMachine As New MachineAnalysisVM(_MapParentFactory, CurrentProject, aoMachineProject)
                ' Checked changes in a machine's setup measurement list rebuild the tree through
                ' AnalysisMeasurementsChanged.
                AddHandler oMachine.AnalysisSetup.MeasurementList.ItemPropertyChanged, AddressOf AnalysisMeasurementsChanged
                _MachineAnalyses.Add(aoMachineProject.Category, oMachine)
            Next

        Else
            ' Update existing machines
            For Each aoVM As MachineAnalysisVM In _MachineAnalyses.Values
                aoVM.Update()
            Next
        End If

        CreateNavigationWrapper()
    End Sub

    Private Sub CreateNavigationWrapper()
        ' Invoke runs the rebuild synchronously on the UI thread, where the bound Navigation
        ' collection lives, and blocks the caller until it finishes.
        Application.Current.Dispatcher.Invoke(New Action(AddressOf CreateNavigation))
    End Sub

    Public Sub CreateNavigation()
        Dim _oSelectedTag As AnalysisNavigationKey
        ' The selected key is saved before clearing, because the rebuild replaces every node
        ' object and the selection is restored by key.
        If SelectedNavigation Is Nothing Then _oSelectedTag = Nothing Else _oSelectedTag = SelectedNavigation.Tag

        Dim aoVM As MachineAnalysisVM = Nothing
        ' AllowEvents is switched off for the rebuild and back on at the end. The empty-name
        ' RaisePropertyChanged then signals that all properties have changed.
        AllowEvents = False

        Navigation.Clear()

        Dim key As New AnalysisNavigationKey(AnalysisNavigationLevel.FilterReview)
        Dim FilterNavigation As New AnalysisNavigationNode(key)
        FilterNavigation.Text = "Filter Review"
        For Each vm As MachineAnalysisVM In MachineAnalyses.Values
            key = New AnalysisNavigationKey(AnalysisNavigationLevel.FilterReview, vm.SelectedMachineProject.Category)
            Dim machineC As New AnalysisNavigationNode(key)
            machineC.Text = MachineCategory.ToString(vm.SelectedMachineProject.Category)
            FilterNavigation.Children.Add(machineC)
        Next
        Navigation.Add(FilterNavigation)

        key = New AnalysisNavigationKey(AnalysisNavigationLevel.Setup)
        Dim SetupNavigation As New AnalysisNavigationNode(key)
        SetupNavigation.Text = "Setup"
        ' Setup and Results children follow the project's SelectedMachines and skip categories
        ' without a machine view model, while Filter Review lists every machine view model.
        For Each oCategory As Norrilia.Readers.eMachineCategory In CurrentProject.ProjectAnalysisSettings.SelectedMachines
            If MachineAnalyses.TryGetValue(oCategory, aoVM) Then aoVM.CreateSetupNavigation(SetupNavigation)
        Next
        Navigation.Add(SetupNavigation)

        ' The Results branch exists only when the project has analysis results, so a saved Results
        ' selection can vanish and fall back below.
        If CurrentProject.HasAnalysisResults Then
            key = New AnalysisNavigationKey(AnalysisNavigationLevel.Results)
            Dim ResultsNavigation As New AnalysisNavigationNode(key)
            ResultsNavigation.Text = "Results"
            For Each oCategory As Norrilia.Readers.eMachineCategory In CurrentProject.ProjectAnalysisSettings.SelectedMachines
                If MachineAnalyses.TryGetValue(oCategory, aoVM) Then ResultsNavigation.Children.Add(aoVM.CreateResultsNavigation())
            Next
            Navigation.Add(ResultsNavigation)
        End If

        If _oSelectedTag Is Nothing Then
            ' With no earlier selection, the Filter Review root is selected, and UpdateSelectedVM
            ' maps it to no view model because its category is None.
            SelectedNavigation = Navigation.First
        Else
            Dim aoNode As AnalysisNavigationNode = Nothing
            For Each ao As AnalysisNavigationNode In Navigation
                ' Each root is searched in turn. The first node matching the saved key is
                ' reselected and the path to it is expanded.
                aoNode = ao.Find(_oSelectedTag)
                If aoNode IsNot Nothing Then
                    SelectedNavigation = aoNode
                    SelectedNavigation.IsSelected = True
                    AnalysisVM.ExpandPath(ao, _oSelectedTag)
                    Exit For
                End If
            Next
            ' If the saved node no longer exists, for example because its machine was deselected,
            ' the first root is selected.
            If aoNode Is Nothing Then SelectedNavigation = Navigation.First
        End If

        AllowEvents = True
        RaisePropertyChanged("")
    End Sub

    ''' <summary>
    ''' Depth-first search that returns True when the node or a descendant matches, expanding each
    ''' child on the way back up. For Results &gt; Machine &gt; Item with Item matching, Item and
    ''' Machine get Expanded set, but the Results root passed in does not.
    ''' </summary>
    Private Shared Function ExpandPath(ByVal aoSearchNode As AnalysisNavigationNode, ByVal aoTag As AnalysisNavigationKey) As Boolean
        Dim lbexpanded As Boolean = False
        If aoSearchNode.Tag.Matches(aoTag) Then
            lbexpanded = True
        Else
            For Each ao As AnalysisNavigationNode In aoSearchNode.Children.Cast(Of AnalysisNavigationNode)()
                If ExpandPath(ao, aoTag) Then
                    ao.Expanded = True
                    lbexpanded = True
                    Exit For
                End If
            Next
        End If
        Return lbexpanded
    End Function

    Private Sub UpdateCanAnalyze()
        Dim lbCanAnalyze As Boolean = False
        ' Stops at the first selected machine that has no analyses and valid settings. For
        ' example, if A has 1 analysis and B has 0 with valid settings, the result is True at B.
        ' An empty selection leaves the result False.
        For Each aoCategory As Norrilia.Readers.eMachineCategory In CurrentProject.ProjectAnalysisSettings.SelectedMachines
            Dim aoMachineProject As MachineProject = CurrentProject.MachineProjects.ItemByCategory(aoCategory)
            lbCanAnalyze = (aoMachineProject.Analyses.Count = 0 AndAlso aoMachineProject.AnalysisSettings.IsValid.GetValue())
            If lbCanAnalyze Then Exit For
        Next

        ' Project-level validity is checked only after some machine qualifies, and both must hold.
        If lbCanAnalyze Then lbCanAnalyze = CurrentProject.ProjectAnalysisSettings.IsValid.GetValue()

        CanAnalyze = lbCanAnalyze

    End Sub

#End Region


End Class
