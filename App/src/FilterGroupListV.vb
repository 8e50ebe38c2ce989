' Hosts a WPF group list inside a WinForms control and passes its double-click on as this
' control's own GroupDoubleClicked event. FilterGroupListVM owns the WPF view model, which becomes
' the list's data context, and UpdateGroups puts a filter library into it so the bound list shows
' that library's groups.
Imports System.Windows.Forms.Integration
Imports System.ComponentModel

Namespace Norrilia.WinForms

  ''' <summary>
  ''' Wrapper WPF prvku pro zobrazení seznamu tagovaných ploch
  ''' </summary>
  ''' <remarks>Musí dědit Windows.Forms.Control</remarks>
  Partial Public NotInheritable Class FilterGroupListV
    Inherits UserControl

    Friend Event GroupDoubleClicked As EventHandler

#Region "Constructor"

    ''' <summary>
    ''' The view model's constructor always creates WPFModel, so the data context set here is never
    ''' Nothing.
    ''' </summary>
    Friend Sub New(aoViewModel As FilterGroupListVM)
      'Designer volání
      InitializeComponent()

      'Nastavení kontextu WPF controlu a připojení eventu
      ucGroupList.DataContext = aoViewModel.WPFModel
      AddHandler ucGroupList.GroupDoubleClicked, AddressOf Group_DoubleClicked
    End Sub

#End Region

#Region "Events"

    Private Sub Group_DoubleClicked(sender As Object, e As EventArgs)
      'Předáme event dál
      RaiseEvent GroupDoubleClicked(Me, Nothing)
    End Sub

#End Region

  End Class

  Public NotInheritable Class FilterGroupListVM

    Private mWPFModel As WPFContent.FilterGroupListVM

    Friend Property WPFModel As WPFContent.FilterGroupListVM
      Get
        Return mWPFModel
      End Get
      Private Set(value As WPFContent.FilterGroupListVM)
        mWPFModel = value
      End Set
    End Property

    Friend Sub UpdateGroups(aoLibrary As Common.FilterLibrary)

      ' The WPF model is shared with the list through its data context, so this assignment is all
      ' the refresh the list gets.
      WPFModel.Library = aoLibrary

    End Sub

#Region "Constructor"

    Public Sub New()
      WPFModel = New WPFContent.FilterGroupListVM
    End Sub

#End Region

  End Class

End Namespace
