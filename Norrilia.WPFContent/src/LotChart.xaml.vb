Imports System.Windows.Controls
Imports Norrilia.Common
Imports Telerik.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls.ChartView


Partial Public NotInheritable Class LotChart
    Inherits UserControl


    ''' <summary>
    ''' The XAML declares the chart: the IC bars and, when there are passes, the pass line on its own axis.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
