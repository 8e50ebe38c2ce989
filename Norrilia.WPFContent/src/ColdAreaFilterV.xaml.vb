' Code-behind for the cold-area filter view; its constructor only loads the XAML-defined content.
Imports System.Windows.Controls

Public NotInheritable Class ColdAreaFilterV
    Inherits UserControl

#Region " Constructors "
    Public Sub New()
        Me.InitializeComponent()
    End Sub
#End Region
End Class '=== class ColdAreaFilterV
