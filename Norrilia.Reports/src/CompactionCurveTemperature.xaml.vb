' Code-behind for a XAML user control whose constructor only loads the markup.
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class CompactionCurveTemperature
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
