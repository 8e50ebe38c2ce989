' Shows the per-sublot results of an analysis. A read-only grid lists the sublots, with one column
' per result. Selecting a cell fills a set of tab pages (distribution, semivariogram, thermal
' segregation index, differential, compaction curves or coverage) and redraws a WPF map hosted in
' the form. UpdateData must run first: it takes the view model, writes a summary of the last
' sublot, binds the grid to the view model's SourceTable and loads the first row. Later cell
' changes go through grdResults_RowColChange, which records the column, sublot key and measurement
' on the view model before LoadSelectedResults picks the tabs. ClearData drops the view model, so
' UpdateData has to run again before anything is loaded.
Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports System.Text
Imports System.Windows
Imports Norrilia.WPFContent
Imports C1.Win.C1FlexGrid
Imports Norrilia.Reports
Imports Norrilia.Languages


Friend NotInheritable Class AnalysisResultsSublotAllDataV
    Inherits IAnalysisContent

    ''' <summary>
    ''' Marked not ready while the grid is rebound and loaded in UpdateData, and ready again once
    ''' the first selection has been loaded.
    ''' </summary>
    Private ReadOnly Property moStatus As New Status
    Private Property MapV As MapParentV
    ''' <summary>
    ''' Set by UpdateData and cleared by ClearData; every load and map draw reads it, so it must be
    ''' set before any selection is handled.
    ''' </summary>
    Private Property ViewModel As AnalysisSublotsAllDataVM
    ''' <summary>
    ''' Name of the grid column last selected. LoadSelectedResults and LoadCoverage test its text
    ''' ("-coverage-", "-coverage-area", "-coverage-percent") to choose between coverage and
    ''' measurement results.
    ''' </summary>
    Private Property SelectedColumnName As String = String.Empty

    ''' <summary>
    ''' Created and added to their tab pages in code rather than by the designer; they are ReadOnly,
    ''' so they live as long as the form.
    ''' </summary>
    Private ReadOnly ucDistribution As ucAnalysisDistribution2
    Private ReadOnly ucSemivariogram As ucAnalysisSVG
    Private ReadOnly ucTransverseSVG As AnalysisSublotTransverseSVG

    ''' <summary>
    ''' Selects an item in the <see cref="grdSublotDetails"/> and loads
    ''' all the available results for the lot. Otherwise clears all
    ''' displayed results.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">Event arguments.</param>
    Private Sub grdResults_RowColChange(ByVal sender As Object, ByVal e As EventArgs)
        ' Row 0 is the fixed header row, so only rows from 1 upward hold a sublot.
        If grdSublotDetails.Row > 0 Then

            ' The grid column index is used directly as a SourceTable column index, which relies
            ' on the grid being bound to that same table in UpdateData.
            SelectedColumnName = ViewModel.SourceTable.Columns(grdSublotDetails.Col).ColumnName

            ' Column 0 of each row holds the sublot key; UpdateData hides it from view.
            ViewModel.CurrentSublotKey = DirectCast(grdSublotDetails(grdSublotDetails.Row, 0), String)
            ' A column tagged with extended property key 1 carries the eDataSource it shows.
            ' Untagged columns, such as coverage columns, fall back to None.
            If ViewModel.SourceTable.Columns(grdSublotDetails.Col).ExtendedProperties.ContainsKey(1) Then
                ViewModel.Measurement = DirectCast(ViewModel.SourceTable.Columns(grdSublotDetails.Col).ExtendedProperties(1), eDataSource)
            Else
                ViewModel.Measurement = eDataSource.None
            End If
            ' The view model is updated before loading, because LoadSelectedResults reads
            ' Measurement and the selected column name.
            LoadSelectedResults()

        Else
            ' On the header row the selection is cleared, and the tab pages keep whatever they
            ' last showed.
            SelectedColumnName = String.Empty
            ViewModel.CurrentSublotKey = String.Empty
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' The map is a WPF element, so it is placed in the hostMap element host; its DataContext
        ' is set later, in UpdateData.
        MapV = New MapParentV
        hostMap.Child = MapV

        grpLastSublot.Text = Strings.LastSublot

        ' The grid is read-only but copyable, with no columns and a single fixed header row until
        ' a table is bound to it.
        grdSublotDetails.AllowCopy = True
        grdSublotDetails.AllowEditing = False
        grdSublotDetails.BindingContext = New System.Windows.Forms.BindingContext
        grdSublotDetails.Cols.Count = 0
        grdSublotDetails.Dock = System.Windows.Forms.DockStyle.Fill
        grdSublotDetails.Rows.Count = 1
        grdSublotDetails.Rows.Fixed = 1
        grdSublotDetails.InitializeStyles(False)
        ' Makes the focused cell bold so the selected result stands out.
        grdSublotDetails.Styles.Focus.Font = New System.Drawing.Font(grdSublotDetails.Styles.Focus.Font, System.Drawing.FontStyle.Bold)

        ' The compaction curves control is created by the designer and only needs its view
        ' attached here.
        ucCompactionCurves.Initialize(New AnalysisCompactionCurvesV())

        ucDistribution = New ucAnalysisDistribution2()
        ucDistribution.Appearance.BackColor = System.Drawing.SystemColors.Control
        ucDistribution.Appearance.Options.UseBackColor = True
        ucDistribution.Dock = System.Windows.Forms.DockStyle.Fill
        ucDistribution.Location = New System.Drawing.Point(0, 0)
        ucDistribution.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        ucDistribution.Name = "ucDistribution"
        ucDistribution.Size = New System.Drawing.Size(715, 252)
        ucDistribution.TabIndex = 0
        Me.tbpDistribution.Controls.Add(ucDistribution)

        ucSemivariogram = New ucAnalysisSVG With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Location = New System.Drawing.Point(0, 0),
            .Margin = New System.Windows.Forms.Padding(4, 3, 4, 3),
            .Name = "ucSemivariogram",
            .Size = New System.Drawing.Size(715, 252),
            .TabIndex = 0
        }
        Me.tbpSemivariogram.Controls.Add(ucSemivariogram)

        ucTransverseSVG = New AnalysisSublotTransverseSVG With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Location = New System.Drawing.Point(0, 0),
            .Name = "ucTransverseSVG",
            .Size = New System.Drawing.Size(715, 252),
            .TabIndex = 0
        }
        Me.tbpTransverseSVG.Controls.Add(ucTransverseSVG)

        ' The handler is attached last, after the grid is fully set up.
        AddHandler grdSublotDetails.RowColChange, AddressOf Me.grdResults_RowColChange
    End Sub

    ''' <summary>
    ''' Updates the user interface with the results for the selected lot
    ''' </summary>
    Friend Sub UpdateData(aViewModel As AnalysisSublotsAllDataVM)
        Dim lastSublotKey As String
        Dim lastSublot As Sublot
        Dim sb As StringBuilder
        Dim resultsCollection As AnalysisResultsCollection = Nothing

        ' The map's DataContext is only reassigned when a different view model instance arrives.
        ' Repeated calls with the same instance just refresh the map models.
        If Me.ViewModel IsNot aViewModel Then
            Me.ViewModel = aViewModel
            MapV.DataContext = ViewModel.MapVM
        End If
        ViewModel.MapVM.UpdateModels()

        lblHint.Text = Norrilia.Languages.Strings.SublotDetailsHint
        tbpDistribution.Text = Strings.Distribution
        tbpSemivariogram.Text = Strings.Semivariogram
        tbpCompactionCurve.Text = Strings.CompactionCurves
        tbpDifferential.Text = Strings.Differential
        tbpTransverseSVG.Text = Strings.ThermalSegregationIndex
        tbpCoverage.Text = Strings.Coverage

        sb = New StringBuilder()
        ' Hides the data source selector on each map view model, since the measurement is chosen
        ' through the grid column instead.
        For Each mapVM In ViewModel.MapVM.MapViewModels
            mapVM.DataSourcesVisibility = Visibility.Collapsed
        Next
        ' With no sublot definitions, the summary, grid and tab pages are left as they were.
        If ViewModel.SublotResults.Definitions.Count > 0 Then
            ' The last sublot is the Tag of the last result in the first analysis collection; that
            ' key must exist in Definitions or the lookup fails.
            lastSublotKey = ViewModel.SublotResults.Analyses.First().Value.Last().Tag
            lastSublot = ViewModel.SublotResults.Definitions(lastSublotKey)
            ' Builds a line such as the length label, the unit's full name, ": " and the length
            ' formatted with thousands separators and no decimals.
            sb.AppendLine(Strings.Length & lastSublot.Length.NumericInfo.Unit.ToString(UnitFormat.Full) & ": " & lastSublot.Length.ToString("n0"))
            ' The summary categories always come from the Pass coverage of the temperature source,
            ' whatever measurement is selected in the grid.
            ViewModel.SublotResults.TryGetAnalysis(eCoverageType.Pass, eDataSource.Temperature, resultsCollection)
            If resultsCollection IsNot Nothing Then
                Dim results = resultsCollection.Last()
                Dim currentSpec As DataSpecTemperature = Nothing
                ' Spec lookup for the temperature source, used to turn stored category keys into
                ' display names.
                aViewModel.CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(eDataSource.Temperature, currentSpec)
                If results.Differentials IsNot Nothing Then
                    ' The null-conditional lets an unknown differential category key produce an
                    ' empty name instead of failing.
                    sb.AppendLine(Strings.DifferentialCategory & ": " &
                                  currentSpec.DifferentialThresholds.ItemByKey(results.Differentials.CategoryKey.GetValue())?.Name.GetValue())
                End If
                If results.TransverseSemivariogram IsNot Nothing Then
                    sb.AppendLine(Strings.ThermalSegregationCategory & ": " &
                                  currentSpec.Semivariogram.TsiSpecification.ItemByKey(results.TransverseSemivariogram.TsiCategoryKey.GetValue()).Name.GetValue())
                End If
            End If
            ' Gets the last sublot results
            lblLastSublot.Text = sb.ToString()
            If sb.Length > 0 Then
                grpLastSublot.Visible = True
            Else
                grpLastSublot.Visible = False
            End If

            ' Gets the complete data
            moStatus.Ready = False
            ' BeginUpdate and EndUpdate bracket the rebinding so the grid repaints once, after the
            ' columns are formatted and sized.
            grdSublotDetails.BeginUpdate()
            grdSublotDetails.DataSource = ViewModel.SourceTable
            grdSublotDetails.AutoSizeRow(0)
            ' Hides the key column that grdResults_RowColChange and LoadSelectedResults read by
            ' index.
            grdSublotDetails.Cols(0).Visible = False
            grdSublotDetails.UpdateColumnFormats()
            grdSublotDetails.AutoSizeCols()
            grdSublotDetails.EndUpdate()
            ' Selects the first data row in the last column, then loads the results for that cell
            ' explicitly.
            grdSublotDetails.Select(1, grdSublotDetails.LastCol)
            LoadSelectedResults()
            moStatus.Ready = True
        End If

    End Sub

#Region " IAnalysisContent "

    ''' <summary>
    ''' Empties the charts and detaches the map from the view model. After this, ViewModel is
    ''' Nothing until the next UpdateData.
    ''' </summary>
    Friend Overrides Sub ClearData()
        ucCompactionCurves.ClearData()
        ucDistribution.ClearData()
        ucSemivariogram.ClearData()
        MapV.DataContext = Nothing
        Me.ViewModel = Nothing
    End Sub

    Friend Overrides Sub Show()
        MyBase.Show()
        ' The map's providers are shown and hidden together with the control, then the shapes are
        ' rebuilt for the current selection.
        MapV.ShowProviders()
        DrawMap()
    End Sub

    Friend Overrides Sub Hide()
        ' Only a visible control is hidden, so the map providers are not hidden twice.
        If Visible Then
            MyBase.Hide()
            MapV.HideProviders()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Loads the results summary after selecting a (Column / Laser / Pass) node
    ''' </summary>
    Private Sub LoadSelectedResults()
        Dim hasData As Boolean                  ' Set to true if data is found
        Dim bsResults As AnalysisResults = Nothing
        Dim resultsCollection As AnalysisResultsCollection = Nothing
        Dim sublotKey As String                 ' The key for the selected sublot

        ' Loading variables
        sublotKey = CType(grdSublotDetails(grdSublotDetails.Row, 0), String)

        ' Deletes any pre - selected item
        If String.IsNullOrEmpty(sublotKey) Then
            ' A row without a sublot key shows no tab pages at all.
            tabContents.TabPages.Clear()
        ElseIf SelectedColumnName.Contains("-coverage-") Then
            ' Single requires exactly one analysis collection that holds coverage results; none or
            ' several raise an exception.
            resultsCollection = ViewModel.SublotResults.Analyses.Single(Function(item) item.Value.ContainsCoverageResults()).Value
            bsResults = resultsCollection.GetItem(sublotKey)
            ' If the sublot has no coverage entry, every tab is removed rather than showing stale
            ' coverage.
            If bsResults Is Nothing Then
                tabContents.TabPages.Clear()
            Else
                ' Coverage is shown alone; every measurement tab is removed.
                SetTabPageVisibility(tbpCoverage, True)
                SetTabPageVisibility(tbpDistribution, False)
                SetTabPageVisibility(tbpDifferential, False)
                SetTabPageVisibility(tbpSemivariogram, False)
                SetTabPageVisibility(tbpCompactionCurve, False)
                SetTabPageVisibility(tbpTransverseSVG, False)
                LoadCoverage(bsResults.Coverage)
            End If
        Else
            Dim resultsPass As AnalysisResults = Nothing
            Dim resultsTemp As AnalysisResults = Nothing

            ' Each measurement tab below is shown or removed on its own, according to whether its
            ' results exist for this sublot.
            SetTabPageVisibility(tbpCoverage, False)

            ' Create and update the compaction curves
            hasData = False
            ' Compaction curves only exist for measurements listed in IcmvAvailable; for other
            ' measurements the tab is removed.
            If ViewModel.IcmvAvailable.Contains(ViewModel.Measurement) Then
                ViewModel.SublotResults.TryGetAnalysis(eCoverageType.HistoricalCurve, ViewModel.Measurement, resultsCollection)
                If resultsCollection IsNot Nothing Then
                    resultsPass = resultsCollection.GetItem(eCoverageType.HistoricalCurve, ViewModel.Measurement, sublotKey)
                End If
                ' Temperature results for the same sublot go with the curves but are optional;
                ' resultsTemp may stay Nothing.
                ViewModel.SublotResults.TryGetAnalysis(eCoverageType.HistoricalCurve, eDataSource.Temperature, resultsCollection)
                If resultsCollection IsNot Nothing Then
                    resultsTemp = resultsCollection.GetItem(eCoverageType.HistoricalCurve, eDataSource.Temperature, sublotKey)
                End If
                ' The curves need the measurement's historical results; without them the tab is
                ' removed even if temperature results were found.
                If resultsPass IsNot Nothing Then
                    Dim compactionCurvesVM = New AnalysisCompactionCurvesVM()
                    compactionCurvesVM.UpdateData(ViewModel.CurrentMachineProject, resultsPass,
                                         ViewModel.CompactionCurvesIcmvRange(ViewModel.Measurement),
                                         resultsTemp, ViewModel.CompactionCurvesTemperatureRange,
                                         ViewModel.CompactionCurvesElapsedRange)
                    ucCompactionCurves.UpdateData(compactionCurvesVM)
                    hasData = True
                End If
            End If
            SetTabPageVisibility(tbpCompactionCurve, hasData)

            ' Create and update the differential
            hasData = False
            ' The differential is read from the Pass analysis of the selected measurement. The
            ' null-conditional below covers a sublot missing from that collection.
            ViewModel.SublotResults.TryGetAnalysis(eCoverageType.Pass, ViewModel.Measurement, resultsCollection)
            If resultsCollection IsNot Nothing Then
                bsResults = resultsCollection.GetItem(eCoverageType.Pass, ViewModel.Measurement, sublotKey)
                If bsResults?.Differentials IsNot Nothing Then
                    Dim currentSpec As DataSpecTemperature = Nothing
                    ' The spec for the selected measurement supplies the thresholds and pricing
                    ' the differential control needs.
                    ViewModel.CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(ViewModel.Measurement, currentSpec)
                    ucDifferential.UpdateData(bsResults.Differentials,
                                          currentSpec.DifferentialThresholds,
                                          currentSpec.DifferentialPricing)
                    hasData = True
                End If
            End If
            SetTabPageVisibility(tbpDifferential, hasData)

            ' Creates a Temporal results
            Dim eData As eCoverageType
            ' Final coverage results are preferred; the Pass analysis is used only when no final
            ' coverage collection exists for the measurement.
            ViewModel.SublotResults.TryGetAnalysis(eCoverageType.FinalCoverage, ViewModel.Measurement, resultsCollection)
            If resultsCollection Is Nothing Then
                ViewModel.SublotResults.TryGetAnalysis(eCoverageType.Pass, ViewModel.Measurement, resultsCollection)
                If resultsCollection IsNot Nothing Then
                    eData = eCoverageType.Pass
                End If
            Else
                eData = eCoverageType.FinalCoverage
            End If
            ' If neither collection exists, the null-conditional yields Nothing, which VB treats
            ' as False in an If, so the else branch removes the three tabs.
            If resultsCollection?.TryGetValue(eData, ViewModel.Measurement, sublotKey, bsResults) Then
                ' Create and update the thermal segregation index (should be at LoP unit)
                If bsResults.TransverseSemivariogram Is Nothing Then
                    ' The thermal segregation index, semivariogram and distribution tabs each
                    ' depend only on their own part of the same result.
                    SetTabPageVisibility(tbpTransverseSVG, False)
                Else
                    Dim currentSpec As DataSpecTemperature = Nothing
                    ViewModel.CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(ViewModel.Measurement, currentSpec)
                    ucTransverseSVG.UpdateData(bsResults.TransverseSemivariogram, currentSpec.Semivariogram)
                    SetTabPageVisibility(tbpTransverseSVG, True)
                End If

                ' Create the variogram
                If bsResults.Semivariogram Is Nothing Then
                    SetTabPageVisibility(tbpSemivariogram, False)
                Else
                    ucSemivariogram.UpdateData(bsResults.Semivariogram)
                    SetTabPageVisibility(tbpSemivariogram, True)
                End If

                ' Create and update the sublot distribution
                If bsResults.Statistics Is Nothing Then
                    SetTabPageVisibility(tbpDistribution, False)
                Else
                    ' The distribution is labelled with the measurement's display text.
                    ucDistribution.UpdateData(bsResults, MachineProject.MeasurementToString(ViewModel.Measurement))
                    SetTabPageVisibility(tbpDistribution, True)
                End If

            Else
                ' There is no data for any sublot at this analysis.
                SetTabPageVisibility(tbpDistribution, False)
                SetTabPageVisibility(tbpSemivariogram, False)
                SetTabPageVisibility(tbpTransverseSVG, False)
            End If
        End If

        'finally, update the drawing in the map
        If Visible Then
            ' The map is only redrawn while the control is visible; Show redraws it when the
            ' control appears.
            DrawMap()
        End If
    End Sub

    ''' <summary>
    ''' changes the tabpages visibility
    ''' </summary>
    Private Sub SetTabPageVisibility(item As System.Windows.Forms.TabPage, visible As Boolean)
        ' A page already present keeps its position, so calling this again for a shown tab does
        ' not reorder the tabs.
        If visible Then
            ' New pages go in at index 0, so the page shown last ends up first. If all five
            ' measurement tabs are added fresh in LoadSelectedResults' order (compaction,
            ' differential, thermal segregation, semivariogram, distribution), they read
            ' distribution, semivariogram, thermal segregation, differential, compaction.
            If Not tabContents.TabPages.Contains(item) Then
                ' Insert the result in zero position in order not to mess-up the order
                ' of the graphs types
                tabContents.TabPages.Insert(0, item)
            End If
        Else
            ' Hiding means removing the page from the tab control. The page object stays a field,
            ' so it can be inserted again later.
            tabContents.TabPages.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Loads the coverage data regarding the selected sheet and type (area/percent)
    ''' </summary>
    Private Sub LoadCoverage(aoResults As IDictionary(Of String, CoverageResults))
        ' The column's suffix chooses the table. The only difference between the two calls is the
        ' first flag, False for area and True for percent. With any other suffix the grid keeps
        ' its previous data source.
        If SelectedColumnName.EndsWith("-coverage-area", StringComparison.Ordinal) Then
            grdCoverage.DataSource = CoverageReports.CreateSummaryTable(aoResults,
                                                                 ViewModel.CurrentProject.FilterLibrary.OperationFilters,
                                                                 False, True, False)
        ElseIf SelectedColumnName.EndsWith("-coverage-percent", StringComparison.Ordinal) Then
            grdCoverage.DataSource = CoverageReports.CreateSummaryTable(aoResults,
                                                                 ViewModel.CurrentProject.FilterLibrary.OperationFilters,
                                                                 True, True, False)
        End If
        ' The summary table's Key column is hidden and the remaining columns are formatted and
        ' sized to their contents.
        grdCoverage.Cols("Key").Visible = False
        grdCoverage.UpdateColumnFormats()
        grdCoverage.AutoSizeCols()
        grdCoverage.AutoSizeRow(0)
    End Sub

    Private Sub DrawMap()
        ' Shapes are built from the view model's current sublot and measurement, so it must be set
        ' before this is called.
        ViewModel.CreateMapShapes()
    End Sub

End Class
