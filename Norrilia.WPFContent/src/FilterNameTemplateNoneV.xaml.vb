' Code-behind for the FilterNameTemplateNoneV view; its constructor only loads the XAML-defined
' content.
Imports System.Windows.Controls

Public NotInheritable Class FilterNameTemplateNoneV
    Inherits UserControl

#Region " Constructors "
    Public Sub New()
        Me.InitializeComponent()
    End Sub
#End Region

End Class '=== class FilterNameTemplateNoneV
