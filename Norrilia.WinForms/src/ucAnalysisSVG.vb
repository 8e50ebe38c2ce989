Imports LORDATIX.GeoFramework
Imports LORDATIX.Common
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.Reports.C

''' <summary>
''' Shows one SVG analysis as a table on the left, with its chart filling the remaining width.
''' </summary>
Friend NotInheritable Class ucAnalysisSVG
    Implements IDataContainer

    ''' <summary>
    ''' Initializes a new instance of ucAnalysisSVG.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        grdResults.InitializeStyles(False)

    End Sub

    ''' <summary>
    ''' Clears the grid data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearData() Implements IDataContainer.ClearData

        grdResults.DataSource = Nothing

    End Sub

    ''' <summary>
    ''' Displays/updates the grid and chart data based on an SVG analysis.
    ''' </summary>
    Friend Sub UpdateData(ByVal aoResults As Common.SVGResults)

        ' The grid is rebound before the Nothing check, so a missing result still reaches
        ' SublotToTableStandard; only the chart drawing is guarded.
        grdResults.DataSource = Semivariogram.SublotToTableStandard(aoResults)
        grdResults.UpdateColumnFormats()
        grdResults.AutoSizeCols()

        ' With no results the chart is cleared and disabled rather than drawn.
        If aoResults Is Nothing Then
            chartResults.Enabled = False
            chartResults.Clear(String.Empty)
        Else
            Semivariogram.DrawStandard(chartResults.Chart, aoResults)
            chartResults.Enabled = True
        End If

    End Sub

End Class
