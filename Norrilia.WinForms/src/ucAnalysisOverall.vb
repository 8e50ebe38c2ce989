' Shows the overall results of one machine analysis for a single measurement: UpdateData loads the
' analysis and spot test data and fills the coverage drop-down, and a selection in that drop-down
' picks the matching AnalysisResults and calls LoadView. LoadView then shows or hides the
' distribution and correlation tab pages and passes the selected results to their child controls.
' The selection handler reads CurrentAnalysis, so UpdateData has to run before the drop-down can
' change.
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

<CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")>
Friend NotInheritable Class ucAnalysisOverall

  Inherits IAnalysisContent

#Region " Private "

  Private Const csName As String = NameOf(ucAnalysisOverall)

#Region "Model"
  ''' <summary>
  ''' The coverage result chosen in ddCoverage; when it is Nothing, LoadView hides both tab pages.
  ''' </summary>
  Private Property SelectedResults As AnalysisResults
  Private Property SpotTests As SpotTestCollection
  Private Property SpotTestTypes As SpotTestTypeCollection
  Private Property CurrentAnalysis As MachineAnalysis
  Private Property MeasurementName As String
#End Region

#End Region

#Region " Public "

  Public Sub New()
    MyBase.New
    ' Starts as an empty string, so the child controls never receive a null name before UpdateData
    ' sets it.
    MeasurementName = String.Empty

    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    AddHandler ddCoverage.SelectedIndexChanged, AddressOf ddCoverage_SelectedIndexChanged
  End Sub

  Friend Overrides Sub Show()
    Visible = True
  End Sub
  Friend Overrides Sub Hide()
    Visible = False
  End Sub

#End Region 'Public

#Region " Private "

#Region "Event Handlers"
  Private Sub ddCoverage_SelectedIndexChanged(sender As Object, e As EventArgs)
    ' Each item's Value is the AnalysisResults key that UpdateData stored for it.
    Dim loKey As String = CType(ddCoverage.SelectedItem, ListItem(Of String)).Value

    ' If the key is not in the results, SelectedResults becomes Nothing and LoadView hides both
    ' pages.
    If CurrentAnalysis.OverallResults.Contains(loKey) Then
      SelectedResults = CurrentAnalysis.OverallResults.Item(loKey)
    Else
      SelectedResults = Nothing
    End If
    LoadView()
  End Sub
#End Region

  ''' <summary>
  ''' Stores the chosen analysis and project data, then rebuilds the coverage list from results that
  ''' match the requested measurement.
  ''' </summary>
  Friend Sub UpdateData(aiData As eDataSource, aoProject As Project, aoMachine As MachineProject, asAnalysisKey As String)
    CurrentAnalysis = aoMachine.Analyses.Item(asAnalysisKey)

    SpotTests = aoProject.SpotTests
    SpotTestTypes = aoProject.SpotTestTypes

    lblCoverage.Text = Strings.Coverage
    MeasurementName = MachineProject.MeasurementToString(aiData)

    Dim lsCurrentCoverage As String = Nothing

    ' Keeps the key of the current choice so that the same coverage can be selected again after
    ' the list is rebuilt.
    If ddCoverage.SelectedIndex <> -1 Then
      lsCurrentCoverage = CType(ddCoverage.SelectedItem, ListItem(Of String)).Value
    End If

    Dim liCoverageIndex As Integer = -1

    ddCoverage.Items.Clear()
    ' Only results whose Measurement equals aiData are listed, so each data source gets its own
    ' set of coverages.
    For Each loResults As AnalysisResults In (From aoAnalysisResults As AnalysisResults In CurrentAnalysis.OverallResults Where aoAnalysisResults.Measurement = aiData)
      Dim liPos As Integer
      If loResults.CoverageType = eCoverageType.FinalCoverage Then
        liPos = ddCoverage.Items.Add(New ListItem(Of String)(Strings.FinalCoverage, loResults.Key))
      ElseIf loResults.CoverageType = eCoverageType.AllPasses Then
        liPos = ddCoverage.Items.Add(New ListItem(Of String)(Strings.AllPasses, loResults.Key))
      ElseIf loResults.CoverageType = eCoverageType.IndividualPass Then
        ' Individual passes are labelled with the localized pass text and the tag, so a tag of 3
        ' gives "<pass text> 3".
        liPos = ddCoverage.Items.Add(New ListItem(Of String)(Strings.Pass & " " & loResults.Tag, loResults.Key))
      ElseIf loResults.CoverageType = eCoverageType.RawData Then
        liPos = ddCoverage.Items.Add(New ListItem(Of String)(Strings.RawData, loResults.Key))
      End If
      If loResults.Key = lsCurrentCoverage Then
        liCoverageIndex = liPos
      End If
    Next
    ' If the earlier key is no longer listed, the first entry is selected, and the index change
    ' loads the view through the selection handler.
    If liCoverageIndex = -1 Then
      ddCoverage.SelectedIndex = 0
    Else
      ddCoverage.SelectedIndex = liCoverageIndex
    End If

  End Sub

  ''' <summary>
  ''' Shows the distribution page only when Statistics exists and the correlation page only when at
  ''' least one correlation exists.
  ''' </summary>
  Private Sub LoadView()
    If SelectedResults Is Nothing Then
      tbpDistribution.PageVisible = False
      tbpCorrelation.PageVisible = False
    Else
      If SelectedResults.Statistics Is Nothing Then
        tbpDistribution.PageVisible = False
      Else
        tbpDistribution.Text = Strings.Distribution
        If tabContents.SelectedTabPage Is Nothing Then
          tbpDistribution.PageVisible = True
          ucDistribution.UpdateData(SelectedResults, MeasurementName)
        Else
          ' The page takes the size of the page currently shown before its content is updated, so
          ' the child control is filled at the size it will be displayed.
          tbpDistribution.Width = tabContents.SelectedTabPage.Width
          tbpDistribution.Height = tabContents.SelectedTabPage.Height
          ucDistribution.UpdateData(SelectedResults, MeasurementName)
          tbpDistribution.PageVisible = True
        End If
      End If
      If SelectedResults.Correlations.Count = 0 Then
        tbpCorrelation.PageVisible = False
      Else
        tbpCorrelation.Text = Strings.Correlation
        If tabContents.SelectedTabPage Is Nothing Then
          tbpCorrelation.PageVisible = True
          ucCorrelation.UpdateData(SelectedResults, MeasurementName, SpotTests, SpotTestTypes)
        Else
          tbpCorrelation.Width = tabContents.SelectedTabPage.Width
          tbpCorrelation.Height = tabContents.SelectedTabPage.Height
          ucCorrelation.UpdateData(SelectedResults, MeasurementName, SpotTests, SpotTestTypes)
          tbpCorrelation.PageVisible = True
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' SpotTestTypes and MeasurementName are kept; the next UpdateData overwrites them.
  ''' </summary>
  Friend Overrides Sub ClearData()
    SelectedResults = Nothing
    CurrentAnalysis = Nothing
    SpotTests = Nothing
  End Sub

#End Region 'Private
End Class
