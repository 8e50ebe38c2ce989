' Hosts a WPF paver-stops view inside a WinForms control and binds it to a view model. Assigning a
' different ViewModel either refreshes its map models and binds it, or clears the binding. Show
' and Hide switch visibility together with the view's map providers.
Imports Norrilia.WPFContent

Namespace Norrilia.WinForms
Friend NotInheritable Class ucAnalysisPaverStop
	Inherits IAnalysisContent

#Region " Constants "

  Private Const csName As String = "ucAnalysisPaverStop"

#End Region

#Region " Variables "

  Private _View As PaverStopsV
  Private mViewModel As AnalysisPaverStopsVM

#End Region

#Region " Properties "

  Private ReadOnly Property View As PaverStopsV
    Get
      Return _View
    End Get
  End Property

  Public Property ViewModel As AnalysisPaverStopsVM
    Get
      Return mViewModel
    End Get
    Set(ByVal aoNewVM As AnalysisPaverStopsVM)
      ' Reacts only to a different instance, which also stops ClearData and this setter from
      ' calling each other endlessly.
      If mViewModel IsNot aoNewVM Then
        mViewModel = aoNewVM
        If aoNewVM Is Nothing Then
          ClearData()
        Else
          UpdateData()
        End If
      End If

    End Set
  End Property

#End Region

#Region " Constructor "

  Public Sub New()

    InitializeComponent()

    _View = New PaverStopsV
    Me.hostContent.Child = View
  End Sub

#End Region

#Region " Data Updates "
  Friend Overrides Sub ClearData()
    View.DataContext = Nothing
    ' Goes back through the setter. Because it is already Nothing when the setter called
    ' ClearData, that assignment does nothing.
    ViewModel = Nothing
  End Sub

	''' <summary>
	''' Needs a ViewModel. Its map models are refreshed before binding, so the view sees current
	''' data.
	''' </summary>
	Friend Sub UpdateData()
		ViewModel.MapVM.UpdateModels()
		View.DataContext = ViewModel
	End Sub
#End Region

  Friend Overrides Sub Hide()
    ' The guard makes sure the map providers are hidden only once, even if Hide is called
    ' repeatedly.
    If Me.Visible Then
      Me.Visible = False
      View.HideMapProviders()
    End If
  End Sub

  Friend Overrides Sub Show()
    Me.Visible = True
    View.ShowMapProviders()
    ' Needs a ViewModel to be assigned, because its map shapes are created each time the control
    ' is shown.
    ViewModel.CreateMapShapes()
  End Sub

End Class
End Namespace
