' Renders the results chart to PNG and hands the bytes to QCSublotsVM, which copies them to the
' clipboard or writes them to a chosen file. The view model is cached whenever DataContext
' changes, and the mouse handlers rely on that cache to toggle the first layer of the tracker
' chart view.
Imports System.Windows
Imports System.Windows.Markup
Imports Norrilia.Common
Imports C1.WPF.C1Chart.Extended
Imports C1.WPF.C1Chart
Imports System.IO

Public NotInheritable Class QCSublotsV

  Private Property ViewModel As QCSublotsVM

  Public Sub New()

    ' This call is required by the designer.
    Call InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.

    AddHandler DataContextChanged, AddressOf DataContextChangedHandler

  End Sub

  Private Sub DataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)

    ' Runs again on every DataContext change, so later handlers always read the current view
    ' model.
    ViewModel = CType(DataContext, QCSublotsVM)

  End Sub

  Private Sub QCSublotsV_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

  End Sub

  Private Sub btnSaveChartToClipboard_Click(sender As Object, e As Windows.RoutedEventArgs)

    ' The image exists only in memory and is disposed once the view model has consumed it.
    Using stream = New IO.MemoryStream

      Export.SaveImage(Me.chartResults, stream, ImageFormat.Png)
      QCSublotsVM.SaveChartToClipboard(stream)

    End Using

  End Sub

  Private Sub btnSaveChartToFile_Click(sender As Object, e As Windows.RoutedEventArgs)

    Dim dlg = New Microsoft.Win32.SaveFileDialog With {.Filter = "PNG Image (*.png)|*.png",
                                                       .InitialDirectory = Workspace.DialogPath}

    ' ShowDialog returns a nullable Boolean, and a cancelled or Nothing result skips both the save
    ' and the directory update.
    If dlg.ShowDialog Then

      Using stream = New IO.MemoryStream

        Export.SaveImage(Me.chartResults, stream, ImageFormat.Png)
        If Not QCSublotsVM.SaveChartToFile(stream, dlg.FileName) Then

          MessageBox.Show("Error saving image.", Norrilia.Languages.Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Exclamation)

        End If

      End Using

      ' The chosen folder is remembered even when the save fails, so the next dialog opens there.
      Workspace.DialogPath = IO.Path.GetDirectoryName(dlg.FileName)
    End If

  End Sub

  Private Sub Chart_MouseEnter(sender As Object, e As Input.MouseEventArgs)

    ' Only charts that have a tracker show the overlay layer while the pointer is over them.
    If ViewModel.Tracker IsNot Nothing Then

      DirectCast(ViewModel.ChartView.Layers(0), UIElement).Visibility = Windows.Visibility.Visible

    End If

  End Sub

  Private Sub Chart_MouseLeave(sender As Object, e As Input.MouseEventArgs)

    ' Also checks that a layer exists before hiding it.
    If ViewModel.Tracker IsNot Nothing AndAlso ViewModel.ChartView.Layers.Count > 0 Then

      DirectCast(ViewModel.ChartView.Layers(0), UIElement).Visibility = Windows.Visibility.Collapsed

    End If

  End Sub

End Class
