''' <summary>
''' Displays sublot transverse semivariogram results as a formatted, auto-sized grid table plus a
''' chart. UpdateData always rebuilds the table from the results and spec, then either draws the
''' results and enables the chart or, when the results are Nothing, clears and disables it, while
''' ClearData only unbinds the grid.
''' </summary>
Friend NotInheritable Class AnalysisSublotTransverseSVG
    Inherits IAnalysisContent


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        chartResults.AllowDataCopy = False
        grdResults.InitializeStyles(False)

    End Sub

    Friend Overrides Sub ClearData()

        grdResults.DataSource = Nothing

    End Sub
    Friend Sub UpdateData(ByVal aoResults As Common.TransverseSvgResult, aoSpec As Common.SpecTargetSemivariogram)
        grdResults.DataSource = Reports.Semivariogram.SublotToTableTransverse(aoResults, aoSpec)
        grdResults.UpdateColumnFormats()
        grdResults.AutoSizeCols()

        If aoResults Is Nothing Then
            chartResults.Enabled = False
            chartResults.Clear(String.Empty)

        Else
            Reports.Semivariogram.DrawTransverse(chartResults.Chart, aoResults)
            chartResults.Enabled = True
        End If
    End Sub
End Class
