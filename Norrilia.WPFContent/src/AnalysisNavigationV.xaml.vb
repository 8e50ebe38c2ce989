' Code-behind for the analysis navigation view; construction only loads its XAML-defined
' components.
Partial Public NotInheritable Class AnalysisNavigationV

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
