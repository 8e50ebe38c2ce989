'*******************************************************************************
'**     Purpose:	Results page in the Semivariogram analysis transverse direction
'**********************************************************************************

Namespace Norrilia.WinForms
''' <summary>
''' Results page for the semivariogram transverse direction: a results table docked left and a chart
''' filling the remaining space.
''' </summary>
Friend NotInheritable Class AnalysisSublotTransverseSVG

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        grdResults.InitializeStyles()
    End Sub

    Friend Overrides Sub ClearData()
        grdResults.DataSource = Nothing
    End Sub

    Friend Sub UpdateData(ByVal aoResults As Norrilia.Common.TransverseSvgResult, ByVal aoSpec As Norrilia.Common.SpecTargetSemivariogram)
        grdResults.DataSource = Norrilia.Reports.Semivariogram.SublotToTableTransverse(aoResults, aoSpec)
        grdResults.UpdateColumnFormats()

        grdResults.AutoSizeCols()

        ' A missing result still rebuilds the table, but the chart is cleared and disabled instead
        ' of drawn.
        If aoResults Is Nothing Then
            Me.chartResults.Enabled = False
            chartResults.Clear(String.Empty)
        Else
            Norrilia.Reports.Semivariogram.DrawTransverse(Me.chartResults.Chart, aoResults)
            Me.chartResults.Enabled = True
        End If
    End Sub

End Class
End Namespace
