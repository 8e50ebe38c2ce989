' Hosts four child map views and ties them to one MapParentVM. When the DataContext changes, the
' old view model's events are detached, each child gets one of the first four entries of
' MapViewModels, and new handlers are attached. Context menu requests from the children are
' re-raised as this control's own event. Resizing restarts the view model's attribution timer, and
' before each attribution the view model raises PreviewAttribution to get either the current
' viewport or a cancel. Whenever the layout changes, each child shows or hides its providers
' according to its own Visibility.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Application
Imports System.Windows.Interop
Imports Telerik.Windows.Controls.Map
Imports LORDATIX.UI.Controls
Imports LORDATIX.UI.Win.WindowsUtils
Imports Norrilia.Common
Partial Public NotInheritable Class MapParentV
    Inherits UserControl

    Private Const csName As String = "MapParentV"
    ''' <summary>
    ''' Raised with the originating child map as sender, so handlers can tell which of the four maps
    ''' was clicked.
    ''' </summary>
    Public Event MapContextMenuRequest(ByVal aoSender As Object, ByVal aoItems As Collection(Of MenuItemVM))

    ''' <summary>
    ''' Set to the first top-level Windows Forms form found when a view model is attached, and
    ''' cleared when the DataContext becomes Nothing. It is read on the UI thread to decide whether
    ''' attribution runs.
    ''' </summary>
    Private _topLevelForm As Forms.Form
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        AddHandler map1.MapContextMenuRequest, AddressOf ChildMap_MapContextMenuRequest
        AddHandler map2.MapContextMenuRequest, AddressOf ChildMap_MapContextMenuRequest
        AddHandler map3.MapContextMenuRequest, AddressOf ChildMap_MapContextMenuRequest
        AddHandler map4.MapContextMenuRequest, AddressOf ChildMap_MapContextMenuRequest

        AddHandler DataContextChanged, AddressOf MapParentV_DataContextChanged
        AddHandler SizeChanged, AddressOf MapParentV_SizeChanged
    End Sub

    ''' <summary>
    ''' Any resize restarts the attribution timer; with no view model attached, the null-conditional
    ''' call does nothing.
    ''' </summary>
    Private Sub MapParentV_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ViewModel?.StartAttributionTimer()
    End Sub

#Region "make geo logo show up on child map"
    Private Property ViewModel As MapParentVM
#End Region

    ''' <summary>
    ''' Visible children show their providers, while Hidden and Collapsed ones hide them, so a pane
    ''' unused by the current layout carries no providers.
    ''' </summary>
    Private Shared Sub UpdateChild2(ByVal aoChildMap As MapChildV)
        Select Case aoChildMap.Visibility
            Case Visibility.Visible
                aoChildMap.ShowProviders()
            Case Else
                aoChildMap.HideProviders()
        End Select
    End Sub

    Public Sub ShowProviders()
        UpdateChild2(map1)
        UpdateChild2(map2)
        UpdateChild2(map3)
        UpdateChild2(map4)
    End Sub

    Public Sub HideProviders()
        map1.HideProviders()
        map2.HideProviders()
        map3.HideProviders()
        map4.HideProviders()
    End Sub

    Private Sub ChildMap_MapContextMenuRequest(ByVal aoSender As Object, ByVal aoItems As Collection(Of MenuItemVM))
        RaiseEvent MapContextMenuRequest(aoSender, aoItems)
    End Sub
#Region "ZoomToStation"
    Private Sub ZoomToStation_Click(sender As Object, e As RoutedEventArgs)
        Dim lsVMName As String = String.Format("{0}.{1}", csName, NameOf(ZoomToStation_Click))
        Using stratValue = TelemetryHelpers.Instrumentation.StartActivity(lsVMName)
            Dim loVM As ZoomToStationVM = Nothing
            ' With no AlignmentSource no dialog opens. The file model takes precedence over the
            ' single alignment model, and if neither is set the dialog opens with a Nothing
            ' DataContext.
            Dim loAlignSource = ViewModel.AlignmentSource
            If loAlignSource IsNot Nothing Then
                If loAlignSource.AlignmentFileModel IsNot Nothing Then
                    loVM = New ZoomToStationVM(loAlignSource.AlignmentFileModel.Alignments, loAlignSource.StoredSRS, ViewModel.CurrentProject.StationInterval)
                ElseIf loAlignSource.AlignmentModel IsNot Nothing Then
                    loVM = New ZoomToStationVM(loAlignSource.AlignmentModel, loAlignSource.StoredSRS, ViewModel.CurrentProject.StationInterval)
                End If
                Dim loV As ZoomToStationV
                loV = New ZoomToStationV() With {.DataContext = loVM}
                ' Setting Owner to the hosting Windows Forms window handle keeps the WPF dialog
                ' modal over that window and in front of it.
                Dim loHwndSource = New WindowInteropHelper(loV)
                loHwndSource.Owner = FindParentForm(Me).Handle
                Dim loRes = loV.ShowDialog
                ' The map is recentred only when the dialog returns True and the view model
                ' reports valid input. Location takes latitude first, so Y becomes latitude and X
                ' longitude.
                If Not loRes.HasValue OrElse loRes.GetValueOrDefault Then
                    If loVM IsNot Nothing AndAlso loVM.IsValid AndAlso loRes.HasValue Then
                        'probably should do something about level...
                        ViewModel.Center = New Location(loVM.Coordinates.Y, loVM.Coordinates.X)
                    End If
                End If
            End If
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Clearing the context detaches the children, stops the timer and removes the handlers, so the
    ''' old view model no longer drives this control.
    ''' </summary>
    Private Sub MapParentV_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If DataContext Is Nothing Then
            map1.DataContext = Nothing
            map2.DataContext = Nothing
            map3.DataContext = Nothing
            map4.DataContext = Nothing
            If ViewModel IsNot Nothing Then
                ViewModel.StopAttributionTimer()
                RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
                RemoveHandler ViewModel.PreviewAttribution, AddressOf ViewModel_PreviewAttribution
                HideProviders()
                ViewModel = Nothing
            End If
            _topLevelForm = Nothing
        Else
            ' Old handlers are removed before the new view model is read; otherwise switching view
            ' models would stack subscriptions and the previous one would keep raising into this
            ' view.
            If ViewModel IsNot Nothing Then
                ViewModel.StopAttributionTimer()
                RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
                RemoveHandler ViewModel.PreviewAttribution, AddressOf ViewModel_PreviewAttribution
            End If
            ' A DataContext that is not a MapParentVM leaves ViewModel as Nothing, and the
            ' children keep their previous contexts.
            ViewModel = TryCast(DataContext, MapParentVM)
            If ViewModel IsNot Nothing Then
                ' MapViewModels must hold at least four entries; index i feeds child map i+1.
                map1.DataContext = ViewModel.MapViewModels(0)
                map2.DataContext = ViewModel.MapViewModels(1)
                map3.DataContext = ViewModel.MapViewModels(2)
                map4.DataContext = ViewModel.MapViewModels(3)
                ' These handlers are removed when the DataContext changes again.
                AddHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
                AddHandler ViewModel.PreviewAttribution, AddressOf ViewModel_PreviewAttribution
            End If

            'Track the top level form to avoid cross thread exception
            'when checking the state for map attributions
            For liIndex As Integer = 0 To OpenForms.Count - 1
                ' Only the first top-level form in OpenForms is kept.
                If OpenForms(liIndex).TopLevel Then
                    _topLevelForm = OpenForms(liIndex)
                    Exit For
                End If
            Next

        End If


    End Sub

    Private Sub ViewModel_PreviewAttribution(sender As Object, e As MapAttributionEventArgs)
        ' Dispatcher.Invoke runs the check synchronously on the UI thread and returns its Boolean.
        ' With no tracked form the result is False, so attribution is cancelled.
        Dim isTopFormActive = Application.Current.Dispatcher.Invoke(Function()
                                                                        If _topLevelForm Is Nothing Then Return False
                                                                        Return _topLevelForm.WindowState <> Forms.FormWindowState.Minimized
                                                                    End Function)
        If isTopFormActive Then
            'Only need to do this once since the other
            'child maps will be synced with this one already
            e.Viewport = map1.GetMapViewport()
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' A layout change alters which children are visible, so providers are re-evaluated on all
        ' four. Base provider changes are applied only while this control is visible.
        If e.PropertyName = "MapLayout" Then
            ShowProviders()
        ElseIf e.PropertyName = "BaseMapProviders" AndAlso IsVisible Then
            'On startup, probably only need to call on the parent map when the layout changes
            map1.UpdateBaseProvider()
            map2.UpdateBaseProvider()
            map3.UpdateBaseProvider()
            map4.UpdateBaseProvider()
        End If
    End Sub
End Class
