' Code-behind for a user control that only loads its XAML markup.
Imports System.Windows.Controls

Partial Public NotInheritable Class FilterDefaultsSummaryV
	Inherits UserControl

	Public Sub New()
		InitializeComponent()
	End Sub

End Class
