' Shows the overall results of one machine analysis for a chosen measurement. The user picks a
' coverage variant from a dropdown, and the control shows a distribution tab and a correlation tab
' for it. UpdateData stores the analysis and the project's spot test data, refills the dropdown
' with the results for that measurement, and brings back the previous coverage key if it is still
' offered. A dropdown change looks up the results by key and calls LoadView, which hides each tab
' whose data is absent and otherwise passes the results to its child control.
Imports System.Linq
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

Namespace Norrilia.WinForms
Friend NotInheritable Class ucAnalysisOverall
	Inherits IAnalysisContent

#Region " Constants "
	Private Const csName As String = "ucAnalysisOverall"
#End Region

#Region " Variables "
  Private _SelectedResults As AnalysisResults
  Private _SpotTests As SpotTestCollection
  Private _SpotTestTypes As SpotTestTypeCollection
  Private _CurrentAnalysis As MachineAnalysis
  ''' <summary>
  ''' Display text of the measurement, set by UpdateData and passed to both child charts.
  ''' </summary>
  Private _MeasurementName As String = String.Empty
#End Region

#Region " Constructor "
  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub
#End Region

#Region " Properties "
  Private Property SelectedResults() As AnalysisResults
    Get
      Return _SelectedResults
    End Get
    Set(ByVal aoResults As AnalysisResults)
      _SelectedResults = aoResults
    End Set
  End Property

  Private Property SpotTests() As SpotTestCollection
    Get
      Return _SpotTests
    End Get
    Set(ByVal aoSpotTests As SpotTestCollection)
      _SpotTests = aoSpotTests
    End Set
  End Property

  Private Property SpotTestTypes() As SpotTestTypeCollection
    Get
      Return _SpotTestTypes
    End Get
    Set(ByVal aoSpotTestTypes As SpotTestTypeCollection)
      _SpotTestTypes = aoSpotTestTypes
    End Set
  End Property

  Private Property CurrentAnalysis() As MachineAnalysis
    Get
      Return _CurrentAnalysis
    End Get
    Set(ByVal aoAnalysis As MachineAnalysis)
      _CurrentAnalysis = aoAnalysis
    End Set
  End Property

  Private Property MeasurementName() As String
    Get
      Return _MeasurementName
    End Get
    Set(ByVal asMeasurementName As String)
      _MeasurementName = asMeasurementName
    End Set
  End Property
#End Region

#Region " Public Methods "
  Friend Overrides Sub Show()
    Me.Visible = True
  End Sub

  Friend Overrides Sub Hide()
    Me.Visible = False
  End Sub
#End Region

#Region " Event Handlers "
	Private Sub ddCoverage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddCoverage.SelectedIndexChanged
		Workspace.EventLog.AddTrace(csName, "ddCoverage_SelectedIndexChanged")

    ' Each item's Value is the results key that UpdateData added, so it indexes OverallResults
    ' directly.
    SelectedResults = CurrentAnalysis.OverallResults.Item(ddCoverage.SelectedStringItem().Value)

    LoadView()
  End Sub
#End Region

#Region " Data Updates "
	Friend Sub UpdateData(
				ByVal aiData As eDataSource,
				ByVal aoProject As Project,
				ByVal aoMachine As MachineProject,
				ByVal asAnalysisKey As String)

    ' Stays Nothing when the dropdown had no selection before it is refilled.
    Dim sPreviousCoverageKey As String = Nothing

    CurrentAnalysis = aoMachine.Analyses(asAnalysisKey)

		SpotTests = aoProject.SpotTests
    SpotTestTypes = aoProject.SpotTestTypes

    lblCoverage.Text = Languages.Strings.Coverage

    MeasurementName = MachineProject.MeasurementToString(aiData)

    ' The key is read before Clear wipes the items, so the user's coverage choice can survive a
    ' refresh.
    If ddCoverage.SelectedIndex <> -1 Then
      sPreviousCoverageKey = ddCoverage.SelectedStringItem.Value
    End If

    ddCoverage.Clear()
    ' Only results for the requested measurement are listed, and coverage types other than these
    ' four are skipped. A Pass entry gets its Tag after a space, so a tag of 2 shows the Pass text
    ' followed by " 2".
    For Each oAnalysisResults As AnalysisResults In CurrentAnalysis.OverallResults.Where(Function(aoAnalysisResults As AnalysisResults) (aoAnalysisResults.Measurement = aiData))
      If oAnalysisResults.CoverageType = eCoverageType.FinalGrid Then
        ddCoverage.AddItem(Languages.Strings.FinalCoverage, oAnalysisResults.Key)
      ElseIf oAnalysisResults.CoverageType = eCoverageType.AllPasses Then
        ddCoverage.AddItem(Languages.Strings.AllPasses, oAnalysisResults.Key)
      ElseIf oAnalysisResults.CoverageType = eCoverageType.Pass Then
        ddCoverage.AddItem(Languages.Strings.Pass & " " & oAnalysisResults.Tag, oAnalysisResults.Key)
      ElseIf oAnalysisResults.CoverageType = eCoverageType.Raw Then
        ddCoverage.AddItem(Languages.Strings.RawData, oAnalysisResults.Key)
      End If
    Next

    ' With exactly one entry there is nothing to choose, so the dropdown is made read-only. With
    ' zero or several entries it stays editable.
    ddCoverage.Properties.ReadOnly = (ddCoverage.Properties.Items.Count = 1)
    If ddCoverage.ContainsListItem(sPreviousCoverageKey) Then
      ddCoverage.SetCurrentItem(sPreviousCoverageKey)
      ' SelectedResults is looked up with the same key the dropdown now shows.
      SelectedResults = CurrentAnalysis.OverallResults.Item(sPreviousCoverageKey)
    Else
      ' Otherwise the first entry is chosen, and the change handler above turns that into
      ' SelectedResults and a LoadView call.
      ddCoverage.SelectedIndex = 0
    End If

  End Sub

  ''' <summary>
  ''' Needs SelectedResults to be set. A tab is hidden when its data is missing: no Statistics for
  ''' the distribution tab, or an empty Correlations collection for the correlation tab.
  ''' </summary>
  Private Sub LoadView()

    If (SelectedResults.Statistics Is Nothing) Then
      tbpDistribution.PageVisible = False
    Else
      tbpDistribution.Text = Languages.Strings.Distribution

      If tabContents.SelectedTabPage Is Nothing Then
        'when the user doesn't open any tab then the control that is trying to restore a layout is created but is never displayed
        'and when it is newly created it has 0 size, so the chart fails
        tbpDistribution.PageVisible = True
        ucDistribution.UpdateData(SelectedResults, MeasurementName)
      Else
        ' The hidden page takes the selected page's size before the chart is filled, and it is
        ' shown only afterwards, so the chart gets a real size.
        tbpDistribution.Width = tabContents.SelectedTabPage.Width
        tbpDistribution.Height = tabContents.SelectedTabPage.Height
        ucDistribution.UpdateData(SelectedResults, MeasurementName)
        tbpDistribution.PageVisible = True
      End If
    End If

    If SelectedResults.Correlations.Count = 0 Then
      tbpCorrelation.PageVisible = False
    Else
      tbpCorrelation.Text = Languages.Strings.Correlation

      If tabContents.SelectedTabPage Is Nothing Then
        'when the user doesn't open any tab then the control that is trying to restore a layout is created but is never displayed
        'and when it is newly created it has 0 size, so the chart fails
        tbpCorrelation.PageVisible = True
        ' Unlike the distribution chart, the correlation chart also needs the project's spot tests
        ' and spot test types.
        ucCorrelation.UpdateData(SelectedResults, MeasurementName, SpotTests, SpotTestTypes)
      Else
        tbpCorrelation.Width = tabContents.SelectedTabPage.Width
				tbpCorrelation.Height = tabContents.SelectedTabPage.Height
				ucCorrelation.UpdateData(SelectedResults, MeasurementName, SpotTests, SpotTestTypes)
				tbpCorrelation.PageVisible = True
			End If
		End If
  End Sub
#End Region

#Region " Clear "
  ''' <summary>
  ''' Only these three references are released. SpotTestTypes, MeasurementName and the dropdown
  ''' items stay until the next UpdateData replaces them.
  ''' </summary>
  Friend Overrides Sub ClearData()
    SelectedResults = Nothing
    CurrentAnalysis = Nothing
    SpotTests = Nothing
  End Sub
#End Region

End Class
End Namespace
