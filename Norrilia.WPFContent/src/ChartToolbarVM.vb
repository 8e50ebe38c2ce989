' Builds the chart toolbar as four buttons, each pairing a localized tooltip and a packed 16-pixel
' icon with one of four relay commands. The commands do no chart work themselves. The two
' clipboard commands only raise an event. The two file commands first ask for a target path in a
' save dialog and then pass the chosen file name in their event. Handlers in the same assembly
' subscribe to these events and do the actual export, while the file commands share the last used
' folder through Workspace.DialogPath.
Imports System.Collections.ObjectModel
Imports Norrilia.Common

''' <summary>
''' Описание панели инструментов диаграммы.
''' </summary>
Public NotInheritable Class ChartToolbarVM
  ''' <summary>
  ''' Field initializers for the commands and for Items run before this body, so the command
  ''' properties read below are already set when the buttons are built.
  ''' </summary>
  Public Sub New()

    ' Наполняем коллекцию
    Dim lo As ButtonVM


    ' Buttons are appended in display order: image to clipboard, image to file, data to clipboard,
    ' data to file.
    lo = New ButtonVM
    With lo
      .Tooltip = Norrilia.Languages.Strings.ChartImageToClipboard
      .ImagePath = "/Norrilia.WPFContent;component/src/Resources/ChartImageToClipboard_16.png"
      .Command = SaveToClipboard
    End With
    Items.Add(lo)

    lo = New ButtonVM
    With lo
      .Tooltip = Norrilia.Languages.Strings.ChartImageToFile
      .ImagePath = "/Norrilia.WPFContent;component/src/Resources/ChartImageToFile_16.png"
      .Command = SaveToFile
    End With
    Items.Add(lo)


    lo = New ButtonVM
    With lo
      .Tooltip = Norrilia.Languages.Strings.ChartDataToClipboard
      .ImagePath = "/Norrilia.WPFContent;component/src/Resources/ChartDataToClipboard_16.png"
      .Command = SaveDataToClipboard
    End With
    Items.Add(lo)


    lo = New ButtonVM
    With lo
      .Tooltip = Norrilia.Languages.Strings.ChartDataToFile
      .ImagePath = "/Norrilia.WPFContent;component/src/Resources/ChartDataToFile_16.png"
      .Command = SaveDataToFile
    End With
    Items.Add(lo)


  End Sub

#Region "State"
  ''' <summary>
  ''' Возвращает коллекцию элементов панели инструментов диаграммы.
  ''' </summary>
  Public ReadOnly Property Items As Collection(Of Object) = New Collection(Of Object)

#End Region ' State

#Region "Commands"
  ''' <summary>
  ''' The False argument makes each command hold its handler through a weak reference; the handlers
  ''' belong to this same object, which also holds the commands, so they live as long as it does.
  ''' </summary>
  Private ReadOnly _SaveToClipboard As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveToClipboard_Execute, False)
  Private ReadOnly _SaveToFile As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveToFile_Execute, False)
  Private ReadOnly _SaveDataToClipboard As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveDataToClipboard_Execute, False)
  Private ReadOnly _SaveDataToFile As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf SaveDataToFile_Execute, False)

  ''' <summary>
  ''' Возвращает команду сохранения изображения в буфер вобмена.
  ''' </summary>
  Public ReadOnly Property SaveToClipboard As GalaSoft.MvvmLight.CommandWpf.RelayCommand
    Get
      Return _SaveToClipboard
    End Get
  End Property


  ''' <summary>
  ''' Возвращает команду сохранения изображения в файл.
  ''' </summary>
  Public ReadOnly Property SaveToFile As GalaSoft.MvvmLight.CommandWpf.RelayCommand
    Get
      Return _SaveToFile
    End Get
  End Property


  ''' <summary>
  ''' Возвращает команду сохранения данных в буфер обмена.
  ''' </summary>
  Public ReadOnly Property SaveDataToClipboard As GalaSoft.MvvmLight.CommandWpf.RelayCommand
    Get
      Return _SaveDataToClipboard
    End Get
  End Property


  ''' <summary>
  ''' Возвращает команду сохранения данных в файл.
  ''' </summary>
  Public ReadOnly Property SaveDataToFile As GalaSoft.MvvmLight.CommandWpf.RelayCommand
    Get
      Return _SaveDataToFile
    End Get
  End Property

  ''' <summary>
  ''' An event is raised only when the dialog is confirmed; cancelling makes ShowDialog return False
  ''' or Nothing, which GetValueOrDefault turns into False, so nothing is saved and the remembered
  ''' folder stays unchanged.
  ''' </summary>
  Private Sub SaveToFile_Execute()
    Dim lo As New Microsoft.Win32.SaveFileDialog
    lo.Filter = "PNG Image (*.png)|*.png"
    lo.InitialDirectory = Workspace.DialogPath

    If lo.ShowDialog.GetValueOrDefault Then
      ' Storing the folder of the chosen file makes the next save dialog, image or data, open
      ' there.
      Workspace.DialogPath = System.IO.Path.GetDirectoryName(lo.FileName)
      RaiseEvent SaveToFileClicked(lo.FileName)
    End If
  End Sub
  Private Sub SaveDataToClipboard_Execute()
    RaiseEvent SaveDataToClipboardClicked()
  End Sub
  ''' <summary>
  ''' Same flow as the image export, but the dialog offers only .txt files.
  ''' </summary>
  Private Sub SaveDataToFile_Execute()
    Dim lo As New Microsoft.Win32.SaveFileDialog
    lo.Filter = "Text File (*.txt)|*.txt"
    lo.InitialDirectory = Workspace.DialogPath

    If lo.ShowDialog.GetValueOrDefault Then
      Workspace.DialogPath = System.IO.Path.GetDirectoryName(lo.FileName)
      RaiseEvent SaveDataToFileClicked(lo.FileName)
    End If
  End Sub
  Private Sub SaveToClipboard_Execute()
    RaiseEvent SaveToClipboardClicked()
  End Sub

#End Region ' Commands

#Region "Events"
  ''' <summary>
  ''' Friend events can be handled only by code in this assembly; the file events carry the full
  ''' path picked in the dialog.
  ''' </summary>
  Friend Event SaveDataToFileClicked(ByVal asTargetFile As String)
  Friend Event SaveDataToClipboardClicked()
  Friend Event SaveToClipboardClicked()
  Friend Event SaveToFileClicked(ByVal asTargetFile As String)

#End Region ' Events


End Class
