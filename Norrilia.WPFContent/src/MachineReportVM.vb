' View model behind the report settings panel for one machine project. It builds four checkable
' lists (general items, data sources, analysis sections and measurements), sets their visibility
' for the selected report type, and fills their check marks from the project's saved report
' settings. It keeps IsValid up to date as items change. Choosing PDF, Excel or Text through the
' matching property stores that type on the project and reloads the lists through LoadReport,
' which raises Loading so the shared change handler skips validation while it works. CreateReport
' first copies the check marks back into the selected ReportSettings with UpdateModel, then passes
' them to the PDF, Excel or text generator.
Imports System.ComponentModel
Imports System.IO
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.Readers
Imports System.Windows

''' <summary>
''' The public properties write through the base Set helper, passing their own name as a string, so
''' a renamed property must also change that string.
''' </summary>
Public NotInheritable Class MachineReportVM : Inherits LORDATIX.ObservableObject

#Region "Enums"

    ''' <summary>
    ''' Keys for the general section items; Undefined is never added to GeneralSource, so indexing
    ''' it with Undefined has no matching item.
    ''' </summary>
    Enum eGeneral
        Undefined
        Logo
        Signature
        ImportedDataFilesSummary
        ImportedDataFilesDetails
        DataLotSettings
    End Enum

    ''' <summary>
    ''' Keys for the analysis section items; as with eGeneral, Undefined has no item in
    ''' AnalysisList.
    ''' </summary>
    Enum eAnalysis
        Undefined
        SetupDetails
        Overall
        SublotSummary
        SublotDetails
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' True while LoadReport copies saved settings into the lists, so Item_PropertyChanged skips
    ''' validation for those programmatic check changes.
    ''' </summary>
    Private _Loading As Boolean
    Private _Name As String

    Private _CurrentProject As Project
    Private _CurrentMachineProject As MachineProject

    ''' <summary>
    ''' The project's report settings entry for the selected report type; LoadReport replaces it,
    ''' and UpdateModel writes the check marks back into it.
    ''' </summary>
    Private _SelectedModel As ReportSettings

    ''' <summary>
    ''' Holds only measurement types that are enabled in the analysis settings and used by at least
    ''' one result; it is built once, in the constructor.
    ''' </summary>
    Private _MeasurementList As ObservableItemCollection(Of CheckedListItem(Of eDataSource))
    ''' <summary>
    ''' Its items depend on whether the machine project allows gridding, see LoadMachineSettings.
    ''' </summary>
    Private _DataSourceList As ObservableKeyedCollection(Of eCoverageType, CheckableItemWPF(Of eCoverageType))
    Private _AnalysisList As ObservableKeyedCollection(Of eAnalysis, CheckableItemWPF(Of eAnalysis))
    Private _GeneralSource As ObservableKeyedCollection(Of eGeneral, CheckableItemWPF(Of eGeneral))

#Region "Property Fields"

    Private mPDFReport As Boolean
    Private mExcelReport As Boolean
    Private mTextReport As Boolean

    'visibilidades 
    Private mSourcesVisibility As Visibility
    Private mGeneralVisibility As Visibility
    Private mMeasurementsVisibility As Visibility
    Private mAnalysisVisibility As Visibility
    Private mSublotsVisibility As Visibility

    Private mIsValid As Boolean


#End Region

#End Region

#Region "Construction"

    ''' <summary>
    ''' The order matters: all four lists must exist before PDFReport is set, because that setter
    ''' runs LoadReport, which indexes them by key.
    ''' </summary>
    Public Sub New(ByVal aoProject As Project, ByVal aoMachineProject As MachineProject)
        _CurrentProject = aoProject
        _CurrentMachineProject = aoMachineProject

        'titulo del parent
        _Name = MachineCategory.ToString(CurrentMachineProject.Category)

        'secciones
        _GeneralSource = New ObservableKeyedCollection(Of eGeneral, CheckableItemWPF(Of eGeneral))
        Me._GeneralSource.Add(New CheckableItemWPF(Of eGeneral)(Strings.ReportGeneralLogo, eGeneral.Logo))
        Me._GeneralSource.Add(New CheckableItemWPF(Of eGeneral)(Strings.ReportGeneralFiles, eGeneral.ImportedDataFilesSummary))
        Me._GeneralSource.Add(New CheckableItemWPF(Of eGeneral)(Strings.ReportSettingImportedFilesDetails, eGeneral.ImportedDataFilesDetails))
        Me._GeneralSource.Add(New CheckableItemWPF(Of eGeneral)(Strings.ReportFilterGroups, eGeneral.DataLotSettings))
        Me._GeneralSource.Add(New CheckableItemWPF(Of eGeneral)(Strings.ReportGeneralSignature, eGeneral.Signature))
        AddHandler Me.GeneralSource.PropertyChanged, AddressOf Me.Item_PropertyChanged

        'medidas 
        Dim measurementItems = New List(Of CheckedListItem(Of eDataSource))
        'se agregan todos los datatypes que se han incluido en ANY analysis

        For Each datasource In Utils.CreateDataList()
            Dim value As eDataSource = datasource

            ' A measurement is listed only if the analysis settings enable it and some result uses
            ' it. The overall results of every analysis are checked first, then each sublot
            ' result. Example: a type enabled but present only in one sublot of the second
            ' analysis fails the Any check, and the nested loops then find it.
            If CurrentMachineProject.AnalysisSettings.Measurements.Contains(value) Then
                Dim isUsed = CurrentMachineProject.Analyses.Any(Function(item) _
                    item.Value.OverallResults.ContainsDataType(value))

                ' The three Exit For statements unwind the nested loops at the first sublot result
                ' that contains the type, so a later result cannot reset isUsed to False.
                If Not isUsed Then
                    For Each analysis In CurrentMachineProject.Analyses.Values
                        For Each sublot In analysis.Sublots.Values
                            For Each result In sublot.Analyses.Values
                                isUsed = result.ContainsDataType(value)
                                If isUsed Then Exit For
                            Next

                            If isUsed Then Exit For
                        Next

                        If isUsed Then Exit For
                    Next
                End If

                If isUsed Then
                    measurementItems.Add(New CheckedListItem(Of eDataSource)(MachineProject.MeasurementToString(datasource), datasource))
                End If
            End If
        Next

        _MeasurementList = New ObservableItemCollection(Of CheckedListItem(Of eDataSource))(measurementItems)

        ' The handler is attached before any loading; the Loading flag keeps check marks set
        ' during LoadReport from triggering validation.
        AddHandler _MeasurementList.ItemPropertyChanged, AddressOf Item_PropertyChanged

        ' Created empty here and filled by LoadMachineSettings, which also attaches the change
        ' handler.
        _DataSourceList = New ObservableKeyedCollection(Of eCoverageType, CheckableItemWPF(Of eCoverageType))

        'carga datasources
        LoadMachineSettings()

        'carga analysis
        Me._AnalysisList = New ObservableKeyedCollection(Of eAnalysis, CheckableItemWPF(Of eAnalysis))
        Me._AnalysisList.Add(New CheckableItemWPF(Of eAnalysis)(Strings.ReportSettingsAnalysisSetup, eAnalysis.SetupDetails))
        Me._AnalysisList.Add(New CheckableItemWPF(Of eAnalysis)(Strings.ReportSettingsAnalysisOverall, eAnalysis.Overall))
        Me._AnalysisList.Add(New CheckableItemWPF(Of eAnalysis)(Strings.ReportSettingsAnalysisSublotSummary, eAnalysis.SublotSummary))
        Me._AnalysisList.Add(New CheckableItemWPF(Of eAnalysis)(Strings.ReportSettingsAnalysisSublotDetails, eAnalysis.SublotDetails))

        AddHandler Me.AnalysisList.PropertyChanged, AddressOf Me.Item_PropertyChanged

        ' Setting PDFReport stores PDF as the project's report type, runs LoadReport and validates
        ' the settings.
        Me.PDFReport = True

        ' A second load with the same report type, which reapplies the saved settings after the
        ' PDF property change.
        Me.LoadReport()
    End Sub

    ''' <summary>
    ''' Shared handler for all four lists; outside loading it recomputes IsValid.
    ''' </summary>
    Private Sub Item_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If Me.Loading Then Return

        Me.ValidateSettings()
    End Sub

    ''' <summary>
    ''' Picks the saved settings for the project's report type, sets section visibility for that
    ''' type, then copies saved check marks into the visible sections. Data source check marks are
    ''' copied whatever the visibility of the sections.
    ''' </summary>
    Friend Sub LoadReport()

        Me.SelectedModel = Me.CurrentProject.ReportSettings(Me.CurrentProject.SelectedReportType.GetValue)
        ' Loading stays True until the end of this method, so the check marks set below do not
        ' trigger ValidateSettings; the report type setters validate after calling this.
        Me._Loading = True

        'visibilidades
        Select Case Me.CurrentProject.SelectedReportType.GetValue
            Case eReportType.Excel
                Me.GeneralVisibility = Windows.Visibility.Visible
                ' With no analyses, Excel and PDF show only the general section, because there are
                ' no sources, sections or measurements to choose from.
                If CurrentMachineProject.Analyses.Count = 0 Then
                    Me.SourcesVisibility = Windows.Visibility.Collapsed
                    Me.AnalysisVisibility = Windows.Visibility.Collapsed
                    Me.MeasurementsVisibility = Windows.Visibility.Collapsed
                Else
                    Me.SourcesVisibility = Windows.Visibility.Visible
                    Me.AnalysisVisibility = Windows.Visibility.Visible
                    Me.MeasurementsVisibility = Windows.Visibility.Visible
                    ' The setup details item is shown only for PDF: it is hidden here for Excel
                    ' and shown again in the PDF branch.
                    Me.AnalysisList(eAnalysis.SetupDetails).Visibility = Visibility.Collapsed
                End If

            Case eReportType.PDF
                Me.GeneralVisibility = Windows.Visibility.Visible

                If CurrentMachineProject.Analyses.Count = 0 Then
                    Me.SourcesVisibility = Visibility.Collapsed
                    Me.AnalysisVisibility = Windows.Visibility.Collapsed
                    Me.MeasurementsVisibility = Windows.Visibility.Collapsed
                Else
                    Me.SourcesVisibility = Visibility.Visible
                    Me.AnalysisVisibility = Windows.Visibility.Visible
                    Me.MeasurementsVisibility = Windows.Visibility.Visible

                    Me.AnalysisList(eAnalysis.SetupDetails).Visibility = Visibility.Visible
                End If

            ' Text reports show only the data source list.
            Case eReportType.Text
                Me.SourcesVisibility = Visibility.Visible
                Me.GeneralVisibility = Windows.Visibility.Collapsed
                Me.MeasurementsVisibility = Windows.Visibility.Collapsed
                Me.AnalysisVisibility = Windows.Visibility.Collapsed
        End Select

        'carga cada una de las secciones
        If Me.GeneralVisibility = Windows.Visibility.Visible Then Me.LoadGeneral()
        If Me.SourcesVisibility = Windows.Visibility.Visible Then Me.LoadDataSources()
        If Me.AnalysisVisibility = Windows.Visibility.Visible Then
            Me.AnalysisList(eAnalysis.SetupDetails).Checked = Me.SelectedModel.AnalysisSetupDetails.GetValue()
            Me.AnalysisList(eAnalysis.Overall).Checked = Me.SelectedModel.IncludeOverall.GetValue()
            Me.AnalysisList(eAnalysis.SublotDetails).Checked = Me.SelectedModel.IncludeSublotDetails.GetValue()
            Me.AnalysisList(eAnalysis.SublotSummary).Checked = Me.SelectedModel.IncludeSublotSummary.GetValue()
        End If

        If Me.MeasurementsVisibility = Windows.Visibility.Visible Then
            For Each item In Me.MeasurementList
                item.Checked = Me.SelectedModel.Measurements.Contains(item.Value)

            Next
        End If

        'check marks
        For Each item In Me.DataSourceList
            item.Checked = Me.SelectedModel.Coverages.Contains(item.Value)
        Next

        Me._Loading = False
    End Sub

    ''' <summary>
    ''' Shows the general items that suit the report type, then loads each item's check mark from
    ''' the saved settings whether the item is shown or hidden. LoadReport never calls this for
    ''' Text, because that type collapses the general section first.
    ''' </summary>
    Private Sub LoadGeneral()
        Select Case Me.CurrentProject.SelectedReportType.GetValue
            Case eReportType.Excel
                Me.GeneralSource(eGeneral.Logo).Visibility = Visibility.Collapsed 'oculta la imagen
                Me.GeneralSource(eGeneral.Signature).Visibility = Visibility.Collapsed 'quita signature
                Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.DataLotSettings).Visibility = Visibility.Visible

            Case eReportType.PDF
                ' The logo option is offered only when the logo file set in the workspace options
                ' exists on disk.
                If IO.File.Exists(Workspace.Options.LogoTargetPath) Then
                    Me.GeneralSource(eGeneral.Logo).Visibility = Visibility.Visible
                Else
                    Me.GeneralSource(eGeneral.Logo).Visibility = Visibility.Collapsed 'oculta la imagen
                End If

                Me.GeneralSource(eGeneral.Signature).Visibility = Visibility.Visible
                Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Visibility = Visibility.Visible
                Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Visibility = Visibility.Visible
                Me.GeneralSource(eGeneral.DataLotSettings).Visibility = Visibility.Collapsed

            Case eReportType.Text
                Me.GeneralSource(eGeneral.Logo).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.Signature).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Visibility = Visibility.Collapsed
                Me.GeneralSource(eGeneral.DataLotSettings).Visibility = Visibility.Collapsed
        End Select

        Me.GeneralSource(eGeneral.Logo).Checked = Me.SelectedModel.IncludeLogo.GetValue()
        Me.GeneralSource(eGeneral.Signature).Checked = Me.SelectedModel.IncludeSignature.GetValue()

        Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Checked = Me.SelectedModel.ImportedFiles.GetValue()
        Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Checked = Me.SelectedModel.ImportedFilesDetails.GetValue()
        Me.GeneralSource(eGeneral.DataLotSettings).Checked = Me.SelectedModel.FilterGroupsDetails.GetValue()

        Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Checked = Me.SelectedModel.ImportedFiles.GetValue()
        Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Checked = Me.SelectedModel.ImportedFilesDetails.GetValue()
        Me.GeneralSource(eGeneral.Logo).Checked = Me.SelectedModel.IncludeLogo.GetValue()
    End Sub

    ''' <summary>
    ''' Autocalibration exists only on gridding-capable machines, hence the Contains check before
    ''' indexing; text reports hide it.
    ''' </summary>
    Private Sub LoadDataSources()
        If Me.DataSourceList.Contains(eCoverageType.Autocalibration) Then
            If Me.CurrentProject.SelectedReportType.GetValue = eReportType.Text Then
                Me.DataSourceList(eCoverageType.Autocalibration).Visibility = Visibility.Collapsed
            Else
                Me.DataSourceList(eCoverageType.Autocalibration).Visibility = Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gridding-capable machines get Gridding, Grid and Autocalibration; other machines get only
    ''' Project. This runs once from the constructor, so the list does not change when the report
    ''' type changes.
    ''' </summary>
    Private Sub LoadMachineSettings()
        If Me.CurrentMachineProject.GriddingAllowed Then
            'agrega datasources
            Me._DataSourceList.Add(New CheckableItemWPF(Of eCoverageType)(CoverageType.ToString(eCoverageType.Gridding), eCoverageType.Gridding))
            Me._DataSourceList.Add(New CheckableItemWPF(Of eCoverageType)(CoverageType.ToString(eCoverageType.Grid), eCoverageType.Grid))
            Me._DataSourceList.Add(New CheckableItemWPF(Of eCoverageType)(CoverageType.ToString(eCoverageType.Autocalibration), eCoverageType.Autocalibration))
        Else
            Me._DataSourceList.Add(New CheckableItemWPF(Of eCoverageType)(CoverageType.ToString(eCoverageType.Project), eCoverageType.Project))
        End If

        AddHandler Me.DataSourceList.PropertyChanged, AddressOf Me.Item_PropertyChanged
    End Sub

    ''' <summary>
    ''' The Xor of the three flags is true when one or all three are set; with none or two set,
    ''' IsValid keeps its last value. When the check runs, the first set flag in the order PDF,
    ''' Excel, Text picks the rule.
    ''' </summary>
    Private Sub ValidateSettings()
        Dim valid = True
        If Me.PDFReport Xor Me.ExcelReport Xor Me.TextReport Then
            Dim glob = True
            Dim local = True

            If glob Then
                glob = Me.PDFReport Or Me.ExcelReport Or Me.TextReport
            End If

            If glob Then
                If Me.PDFReport Then
                    ' PDF is valid if any visible general item is checked. Otherwise, with the
                    ' analysis section shown, a checked setup details item is enough; without it,
                    ' at least one data source and one measurement must be checked. Example: no
                    ' general item checked, setup unchecked, Grid checked, one measurement checked
                    ' gives True.
                    glob = (Me.GeneralSource.Any(Function(item) _
                            item.Checked AndAlso item.Visibility = Windows.Visibility.Visible))

                    If Not glob AndAlso Me.AnalysisVisibility = Windows.Visibility.Visible Then
                        If Not Me.AnalysisList(eAnalysis.SetupDetails).Checked Then
                            If Me.DataSourceList.Any(Function(item) item.Checked) Then
                                local = Me.MeasurementList.Any(Function(item) _
                                    item.Checked)
                            Else
                                local = False
                            End If
                        Else
                            local = True
                        End If

                        glob = local
                    End If
                ElseIf Me.ExcelReport Then
                    ' Excel is valid if the data lot settings item is checked, or, when
                    ' measurements are shown, if any measurement is checked. With no analyses the
                    ' measurements are hidden, so only the data lot item can make it valid.
                    If Not Me.GeneralSource(eGeneral.DataLotSettings).Checked Then
                        If Me.MeasurementsVisibility = Windows.Visibility.Visible Then
                            local = Me.MeasurementList.Any(Function(item) _
                                item.Checked)
                        Else
                            local = False
                        End If
                    Else
                        local = True
                    End If

                    glob = local
                ElseIf Me.TextReport Then
                    ' Text is valid when at least one data source is checked.
                    glob = Me.DataSourceList.Any(Function(item) _
                        item.Checked)
                End If
            End If
            valid = glob

            Me.IsValid = valid
        End If
    End Sub

    ''' <summary>
    ''' Returns the generator's result for PDF and Excel. For Text it writes one file per checked
    ''' data source and returns True only if every file was written.
    ''' </summary>
    Friend Function CreateReport(ByVal asPath As String, ByVal asFilePrefix As String) As Boolean
        Dim result As Boolean = False

        ' Copies the current check marks into SelectedModel first, so the generators read the
        ' user's latest choices.
        Me.UpdateModel()

        If Me.PDFReport Then
            ' Using disposes the PDF generator after Create returns, even though Return leaves the
            ' block.
            Using gen As New PDFGenerator()
                Return gen.Create(Me.CurrentProject, Me.CurrentMachineProject, asPath, Me.SelectedModel)
            End Using

        ElseIf Me.ExcelReport Then
            Return ExcelGenerator.Create(Me.CurrentProject, Me.CurrentMachineProject, asPath, Me.SelectedModel)

        ElseIf Me.TextReport Then
            Dim override As OverrideFilter = Nothing
            ' The combined filter group is built once and shared by all checked data sources.
            Dim group = Me.CurrentProject.FilterLibrary.CreateCombinedGroup(Me.CurrentMachineProject, Me.CurrentProject.SelectedFilterGroup)
            Dim view As MachineDataView
            Dim fileName As String

            For Each item In Me.DataSourceList
                If item.Checked Then
                    ' If the project's selected override key names one of the machine project's
                    ' override filters, that filter is applied to the shared group before each
                    ' view is obtained.
                    If Me.CurrentMachineProject.FilterLibrary.OverrideFilters.TryGetValue(Me.CurrentProject.SelectedOverrideFilterKey.GetValue, override) Then
                        group.ApplyOverride(override)
                    End If

                    view = Me.CurrentMachineProject.ObtainDataView(item.Value, group, False, True)

                    ' Example: a prefix of Lot1 and an item text of Grid give "Lot1 - Grid.txt"
                    ' inside asPath.
                    fileName = Path.Combine(asPath, asFilePrefix & " - " & item.Text & ".txt")

                    result = TextGenerator.Create(Me.CurrentProject, Me.CurrentMachineProject, view, fileName)
                    ' The first failed file returns False at once, and later sources are not
                    ' written.
                    If Not result Then Return False
                End If
            Next
        End If

        ' For Text with no checked source this is still the initial False.
        Return result
    End Function

    ''' <summary>
    ''' Rewrites the fields of SelectedModel from the lists, including items hidden for the current
    ''' report type, so hidden check marks loaded earlier are stored back unchanged.
    ''' </summary>
    Private Sub UpdateModel()
        'actualiza el modelo 

        Dim model = Me.SelectedModel

        ' Resizing to zero empties the coverage list before the checked sources are appended in
        ' list order, so no earlier selection is left in it.
        model.Coverages.Resize(0, False)

        For Each item In Me.DataSourceList
            If item.Checked Then
                Me.SelectedModel.Coverages.Append(item.Value)
            End If
        Next

        'logo path
        model.LogoPath.SetValue(Workspace.Options.LogoTargetPath)
        'files imported
        model.ImportedFiles.SetValue(Me.GeneralSource(eGeneral.ImportedDataFilesSummary).Checked)
        ' These flags are taken from the items' check marks even when the items are collapsed for
        ' the current report type.
        model.ImportedFilesDetails.SetValue(Me.GeneralSource(eGeneral.ImportedDataFilesDetails).Checked)

        'include logo
        model.IncludeLogo.SetValue(Me.GeneralSource(eGeneral.Logo).Checked)
        'overall
        model.IncludeOverall.SetValue(Me.AnalysisList(eAnalysis.Overall).Checked)
        'include signature
        model.IncludeSignature.SetValue(Me.GeneralSource(eGeneral.Signature).Checked)
        'include sublot details
        model.IncludeSublotDetails.SetValue(Me.AnalysisList(eAnalysis.SublotDetails).Checked)
        'sublot summary
        model.IncludeSublotSummary.SetValue(Me.AnalysisList(eAnalysis.SublotSummary).Checked)
        'Filter Groups
        model.FilterGroupsDetails.SetValue(Me.GeneralSource(eGeneral.DataLotSettings).Checked)
        'Analysis setup details 
        model.AnalysisSetupDetails.SetValue(Me.AnalysisList(eAnalysis.SetupDetails).Checked)

        ' Emptied the same way as Coverages, then refilled from the checked measurements in list
        ' order.
        model.Measurements.Resize(0, False)

        'populates the measurements selection
        For Each item In Me.MeasurementList
            If item.Checked Then
                Me.SelectedModel.Measurements.Append(item.Value)
            End If
        Next

        model = Nothing
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Name As String
        Get
            Return Me._Name
        End Get
    End Property

    Private Property Loading As Boolean
        Get
            Return Me._Loading
        End Get
        Set(ByVal value As Boolean)
            Me._Loading = value
        End Set
    End Property

    Private ReadOnly Property CurrentProject As Project
        Get
            Return Me._CurrentProject
        End Get
    End Property

    Friend ReadOnly Property CurrentMachineProject As MachineProject
        Get
            Return Me._CurrentMachineProject
        End Get
    End Property

    Private Property SelectedModel As ReportSettings
        Get
            Return Me._SelectedModel
        End Get
        Set(ByVal value As ReportSettings)
            Me._SelectedModel = value
        End Set
    End Property

#Region "Collections"

    Public ReadOnly Property MeasurementList As ObservableItemCollection(Of CheckedListItem(Of eDataSource))
        Get
            Return Me._MeasurementList
        End Get
    End Property

    Public ReadOnly Property DataSourceList As ObservableKeyedCollection(Of eCoverageType, CheckableItemWPF(Of eCoverageType))
        Get
            Return Me._DataSourceList
        End Get
    End Property

    Public ReadOnly Property AnalysisList As ObservableKeyedCollection(Of eAnalysis, CheckableItemWPF(Of eAnalysis))
        Get
            Return Me._AnalysisList
        End Get
    End Property

    Public ReadOnly Property GeneralSource As ObservableKeyedCollection(Of eGeneral, CheckableItemWPF(Of eGeneral))
        Get
            Return Me._GeneralSource
        End Get
    End Property

#End Region


#Region "Property Fields"

    Public Property PDFReport As Boolean
        Get
            Return Me.mPDFReport
        End Get
        Set(ByVal value As Boolean)
            ' Clearing the flag skips the reload but still revalidates; only setting it to True
            ' changes the project's report type.
            Me.Set(Me.mPDFReport, value, "PDFReport")
            If value Then
                Me.CurrentProject.SelectedReportType.SetValue(eReportType.PDF)
                Me.LoadReport()
            End If

            Me.ValidateSettings()
        End Set
    End Property

    Public Property ExcelReport As Boolean
        Get
            Return Me.mExcelReport
        End Get
        Set(ByVal value As Boolean)
            ' Same pattern as PDFReport: True selects Excel on the project and reloads the lists.
            Me.Set(Me.mExcelReport, value, "ExcelReport")
            If value Then
                Me.CurrentProject.SelectedReportType.SetValue(eReportType.Excel)
                Me.LoadReport()
            End If

            Me.ValidateSettings()
        End Set
    End Property

    Public Property TextReport As Boolean
        Get
            Return Me.mTextReport
        End Get
        Set(ByVal value As Boolean)
            ' Same pattern as PDFReport: True selects Text on the project and reloads the lists.
            Me.Set(Me.mTextReport, value, "TextReport")
            If value Then
                Me.CurrentProject.SelectedReportType.SetValue(eReportType.Text)
                Me.LoadReport()
            End If

            Me.ValidateSettings()
        End Set
    End Property

    Public Property SourcesVisibility As Visibility
        Get
            Return Me.mSourcesVisibility
        End Get
        Set(ByVal value As Visibility)
            Me.Set(Me.mSourcesVisibility, value, "SourcesVisibility")
        End Set
    End Property

    Public Property GeneralVisibility As Visibility
        Get
            Return Me.mGeneralVisibility
        End Get
        Set(ByVal value As Visibility)
            Me.Set(Me.mGeneralVisibility, value, "GeneralVisibility")
        End Set
    End Property

    Public Property MeasurementsVisibility As Visibility
        Get
            Return Me.mMeasurementsVisibility
        End Get
        Set(ByVal value As Visibility)
            Me.Set(Me.mMeasurementsVisibility, value, "MeasurementsVisibility")
        End Set
    End Property

    Public Property AnalysisVisibility As Visibility
        Get
            Return Me.mAnalysisVisibility
        End Get
        Set(ByVal value As Visibility)
            Me.Set(Me.mAnalysisVisibility, value, "AnalysisVisibility")
        End Set
    End Property

    Public Property SublotsVisibility As Visibility
        Get
            Return Me.mSublotsVisibility
        End Get
        Set(ByVal value As Visibility)
            Me.Set(Me.mSublotsVisibility, value, "SublotsVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Written only by ValidateSettings, through the private setter.
    ''' </summary>
    Public Property IsValid As Boolean
        Get
            Return Me.mIsValid
        End Get

        Private Set(ByVal value As Boolean)
            Me.Set(Me.mIsValid, value, "IsValid")
        End Set
    End Property

#End Region

#End Region

End Class
