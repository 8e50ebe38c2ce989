' Code-behind for a XAML user control that only loads its markup.
Imports System.Windows
Imports System.Windows.Controls


Public NotInheritable Class CompactionCurveIcmv
    Inherits UserControl


    Public Sub New()
        InitializeComponent()
    End Sub

End Class
