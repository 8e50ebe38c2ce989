Imports System.Windows.Controls
Imports Norrilia.Common
Imports Telerik.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls.ChartView


Partial Public NotInheritable Class LotChart
    Inherits UserControl


    ''' <summary>
    ''' The XAML declares only an empty RadCartesianChart named chart.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
