' Code-behind for the function filter view; its constructor only loads the XAML content.
Imports System.Windows.Controls

Partial Public NotInheritable Class FunctionFilterV
    Inherits UserControl

#Region " Constructors "
    Public Sub New()
        Me.InitializeComponent()
    End Sub
#End Region

End Class '=== class FunctionFilterV
