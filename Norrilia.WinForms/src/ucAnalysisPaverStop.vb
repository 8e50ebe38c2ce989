' Hosts a WPF paver stops view and binds it to an AnalysisPaverStopsVM. Assigning a view model
' refreshes its map models and sets the view's DataContext. Assigning Nothing clears the binding.
' Show and Hide switch the map providers on and off together with visibility.
Imports Norrilia.Common
Imports Norrilia.WPFContent

<CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")>
Friend NotInheritable Class ucAnalysisPaverStop
  Inherits IAnalysisContent


#Region " Private "
  Private Const csName As String = NameOf(ucAnalysisPaverStop)

  Private ReadOnly Property View As PaverStopsV

  Private mViewModel As AnalysisPaverStopsVM


#End Region 'Private

#Region " Public "

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()
    _View = New PaverStopsV
    ' Add any initialization after the InitializeComponent() call.
    hostContent.Child = View

  End Sub

  Public Property ViewModel As AnalysisPaverStopsVM
    Get
      Return mViewModel
    End Get
    Set
      ' The identity check also ends the loop where ClearData sets ViewModel to Nothing, which
      ' runs ClearData once more.
      If mViewModel IsNot Value Then
        mViewModel = Value

        If Value Is Nothing Then
          ClearData()
        Else
          UpdateData()
        End If
      End If
    End Set
  End Property

  Friend Overrides Sub ClearData()
    View.DataContext = Nothing
    ViewModel = Nothing
  End Sub

  Friend Sub UpdateData()
    ' Map models are refreshed before the view binds, so bindings read current data.
    ViewModel.MapVM.UpdateModels()
    View.DataContext = ViewModel
  End Sub

  Friend Overrides Sub Hide()
    ' Map providers are hidden only when the control is visible, so repeated calls do nothing.
    If Visible Then
      Visible = False
      View.HideMapProviders()
    End If
  End Sub

  Friend Overrides Sub Show()
    Visible = True

    View.ShowMapProviders()
    ' Needs a ViewModel to be set before Show is called.
    ViewModel.CreateMapShapes()
  End Sub

#End Region 'Public

End Class
