' Puts a WPF map view inside a WinForms content control. The control adds no ribbon items and has
' no text of its own. It binds only the MapVM part of its viewer view model, and Show and Hide
' switch the ribbon group, the control's visibility and the map providers together.
Imports System.Windows.Forms.Integration
Imports System.ComponentModel
Imports Norrilia.Reports

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Namespace Norrilia.WinForms

  ''' <summary>
  ''' Wrapper WPF prvku pro implementace IContentControl rozhraní
  ''' </summary>
  ''' <remarks>Musí dědit Windows.Forms.Control</remarks>
  Partial Friend NotInheritable Class ucViewer
    Inherits IContentControl

    Private ReadOnly Property MapView As WPFContent.MapParentV

    Private Property ViewModel As WPFContent.ViewerVM

#Region "Constructors"

    Public Sub New()
      'Designer volání
      InitializeComponent()

      '-----------------------------------------------
      'Vytvoření prvků

      Me._MapView = New WPFContent.MapParentV()

      Me.hostMap.Child = MapView

    End Sub

#End Region

#Region "IContentControl"

    Public Overrides Sub Hide()
      'Ribbon
      RibbonPageGroup.Visible = False

      Me.Visible = False

      ' Map providers stop while hidden and start again in Show.
      MapView.HideProviders()

    End Sub

    Public Overrides Sub Show(aoRibbon As RibbonControl)
      'Ribbon
      RibbonPageGroup.Visible = True

      Me.Visible = True

      MapView.ShowProviders()

    End Sub

    Public Overrides Sub SetLanguage()

      'Není text

    End Sub

    Public Overrides Sub ClearData()

      MapView.DataContext = Nothing
      ' After this, UpdateData fails until UpdateViewModel supplies a view model again.
      ViewModel = Nothing

    End Sub

    Public Overrides Sub UpdateData(aoProject As Common.Project)

      ViewModel.MapVM.UpdateModels()

      If Me.Visible Then
        ' Maps redraw only while visible; model updates happen even when hidden.
        ViewModel.MapVM.RedrawMaps()
      End If

    End Sub

    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)

      ViewModel = aoViewModel

      ' The map view binds to the map part of the view model, not the whole viewer model.
      MapView.DataContext = ViewModel.MapVM

    End Sub

#End Region

  End Class

End Namespace
