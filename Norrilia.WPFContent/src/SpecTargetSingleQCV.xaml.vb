' Code-behind for a view that only loads its XAML components.
Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class SpecTargetSingleQCV

  Sub New()
    InitializeComponent()

  End Sub

End Class
