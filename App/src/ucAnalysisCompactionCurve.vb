' Hosts one chart, which ClearData empties and UpdateData redraws by handing the chart, a
' historical curve and a name to a report routine.
Namespace Norrilia.WinForms
Friend NotInheritable Class ucAnalysisCompactionCurve
  Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Public Methods"

  Friend Sub ClearData()
    chartCurve.Clear(String.Empty)
  End Sub

  Friend Sub UpdateData(ByVal aoResults As Common.HistoricalCurve, ByVal asICMVName As String)
    Norrilia.Reports.CompactionCurveReports.DrawChart(chartCurve.Chart, aoResults, asICMVName)
  End Sub

#End Region

End Class
End Namespace
