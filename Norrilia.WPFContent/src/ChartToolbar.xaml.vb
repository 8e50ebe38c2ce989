''' <summary>
''' The chart toolbar (image and data to clipboard or file) of ChartToolbarVM; its clicks come out as
''' this control's events, with the chosen file where there is one.
''' </summary>
Partial Public NotInheritable Class ChartToolbar
    Inherits UserControl

    Public Event SaveToClipboardClicked()
    Public Event SaveToFileClicked(ByVal asTargetFile As String)
    Public Event SaveDataToClipboardClicked()
    Public Event SaveDataToFileClicked(ByVal asTargetFile As String)

    Private ReadOnly moViewModel As New ChartToolbarVM()

    Public Sub New()
        InitializeComponent()
        toolbarItems.DataContext = moViewModel
        AddHandler moViewModel.SaveToClipboardClicked, Sub() RaiseEvent SaveToClipboardClicked()
        AddHandler moViewModel.SaveToFileClicked, Sub(asFile) RaiseEvent SaveToFileClicked(asFile)
        AddHandler moViewModel.SaveDataToClipboardClicked, Sub() RaiseEvent SaveDataToClipboardClicked()
        AddHandler moViewModel.SaveDataToFileClicked, Sub(asFile) RaiseEvent SaveDataToFileClicked(asFile)
    End Sub

End Class
