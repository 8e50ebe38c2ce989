Imports Norrilia.Common
Imports Telerik.Windows.Controls
Imports Norrilia.Reports

Imports LORDATIX.UI.Win

''' <summary>
''' Holds one docked chart that this control never draws itself. UpdateData hands the chart, the
''' historical curve and the ICMV name to CompactionCurveReports.DrawChart, and ClearData resets the
''' chart through Clear.
''' </summary>
Friend NotInheritable Class ucAnalysisCompactionCurve

    'Regions
    '   Constants and Types
    '   Constructor and Destructor
    '   Component Event Handlers
    '   Private Functions
    '   Internal Functions
    '   Public Functions
    '   Component Variables
    '   Local Variables
    '   Properties

#Region "Constants and Types" '==============================================================

#End Region

#Region "Constructor and Destructor" '=======================================================


#End Region

#Region "Component Event Handlers" '=========================================================


#End Region

#Region "Private Functions" '================================================================


#End Region

#Region "Internal Functions" '==============================================================
    ''' <summary>
    ''' clears data on control
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearData()
        'clear out everything except for axis
        Me.chartCurve.Clear(String.Empty)
    End Sub

    ''' <summary>
    ''' updates the charts
    ''' </summary>
    ''' <param name="aoResults"></param>
    ''' <remarks></remarks>
    Friend Sub UpdateData(ByVal aoResults As HistoricalCurve, ByVal asICMVName As String)

        'use latest results for Curve analysis
        CompactionCurveReports.DrawChart(Me.chartCurve.Chart, aoResults, asICMVName)
    End Sub
#End Region

End Class
