' Shows a correlation chart for one spot-test type chosen from a dropdown. UpdateData stores the
' results, measurement name and spot tests, then UpdateTests rebuilds the dropdown from the
' correlation keys and draws. While it rebuilds, moStatus.Ready is false, so the
' SelectedIndexChanged handler ignores selection changes made by the code; afterwards a user's
' choice updates SelectedTestKey and redraws. UpdateData must run before any redraw, because
' DrawChart reads the stored results.
Namespace Norrilia.WinForms
Friend NotInheritable Class ucAnalysisCorrelation
  Inherits System.Windows.Forms.UserControl

#Region "Declaration Section"

  Private Const csName As String = "ucAnalysisCorrelation"

  Private ReadOnly moStatus As New LORDATIX.Status
  Private moResults As Common.AnalysisResults

  Private Property SelectedTestKey() As String = ""
  Private Property SpotTests() As Common.SpotTestCollection
  Private Property MeasurementName() As String = String.Empty

#End Region

#Region "Private Methods"

  Private Sub ucAnalysisCorrelation_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    ' Keeps the chart filling the control, with a 3-pixel margin on the right and bottom.
    chartResults.Size = New Size(Width - chartResults.Left - 3, Height - chartResults.Top - 3)
  End Sub

  Private Sub ddTestType_SelectedIndexChanged(ByVal sender As Object,
                                              ByVal e As System.EventArgs) Handles ddTestType.SelectedIndexChanged
    If moStatus.Ready Then
      Common.Workspace.EventLog.AddTrace(csName, "ddTestType_SelectedIndexChanged")
      SelectedTestKey = ddTestType.SelectedStringItem.Value
      DrawChart()
    End If
  End Sub

  Private Sub DrawChart()
    Norrilia.Reports.CorrelationReports.DrawCorrelationChart(chartResults.Chart, SpotTests,
                                                         moResults.Correlations(SelectedTestKey), MeasurementName, ddTestType.SelectedStringItem.Text)
  End Sub

#End Region

#Region "Public Methods"

  Friend Sub SetLanguage()
    lblTestType.Text = Languages.Strings.TestType
  End Sub

  Friend Sub UpdateData(ByVal aoResults As Common.AnalysisResults, ByVal asMeasurement As String,
                        ByVal aoSpotTests As Common.SpotTestCollection, ByVal aSpotTestTypes As Common.SpotTestTypeCollection)
    MeasurementName = asMeasurement
    moResults = aoResults
    SpotTests = aoSpotTests
    UpdateTests(aSpotTestTypes)
    SetLanguage()
  End Sub

  Private Sub UpdateTests(ByVal aSpotTestTypes As Common.SpotTestTypeCollection)
    Dim lsSelectedTestKey As String = SelectedTestKey

    moStatus.Ready = False

    ddTestType.Clear()

    For Each lsCorrKey As String In moResults.Correlations.Keys
      ' Every correlation key must have a matching spot-test type, which supplies the display
      ' name; the key itself becomes the item value.
      ddTestType.AddItem(aSpotTestTypes.Items.Item(lsCorrKey).Name, lsCorrKey)
    Next
    ' Keeps the earlier choice across refreshes when it is still present; otherwise the first item
    ' is selected.
    If moResults.Correlations.ContainsKey(lsSelectedTestKey) Then
      ddTestType.SetCurrentItem(lsSelectedTestKey)
    ElseIf moResults.Correlations.Count > 0 Then
      ddTestType.SelectedIndex = 0
      SelectedTestKey = ddTestType.SelectedStringItem.Value
    End If

    ' With one item or none there is nothing to choose, so the dropdown becomes read-only.
    ddTestType.Properties.ReadOnly = ddTestType.Properties.Items.Count < 2

    If moResults.Correlations.Count > 0 Then DrawChart()

    moStatus.Ready = True
  End Sub

#End Region

End Class
End Namespace
