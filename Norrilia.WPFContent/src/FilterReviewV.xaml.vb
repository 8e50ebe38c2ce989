' Code-behind for a WPF user control whose constructor only loads its XAML content.
Imports System.Windows.Controls

Partial Public NotInheritable Class FilterReviewV : Inherits UserControl

  Public Sub New()
    InitializeComponent()
  End Sub

End Class
