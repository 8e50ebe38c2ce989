' Code-behind for the legend dialog: Cancel only closes, while OK first marks the
' CustomizeLegendVM DataContext as accepted and then closes.
Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class CustomizeLegend : Inherits LORDATIX.UI.Win.WPFDialogWindow

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim loVM As CustomizeLegendVM = TryCast(Me.DataContext, CustomizeLegendVM)
        If loVM IsNot Nothing Then loVM.Accept_Execute()
        Me.Close()
    End Sub

End Class
