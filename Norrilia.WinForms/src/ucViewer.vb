Imports Norrilia.WPFContent
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports DevExpress.XtraBars.Ribbon

Friend NotInheritable Partial Class ucViewer

    ''' <summary>
    ''' The map view helds all map controls (setup and result maps)
    ''' </summary>
    Private ReadOnly Property MapView As MapParentV

    ''' <summary>
    '''  The viewmodel from 
    ''' </summary>
    ''' <returns></returns>
    Private Property ViewModel As ViewerVM

    Public Sub New()
        Call InitializeComponent()

        ' Assigned through the backing field because MapView is read-only; it must exist before it
        ' is hosted.
        _MapView = New MapParentV()

        'rem set the mapview into the elementhost used to host a wpf control
        Me.hostMap.Child = MapView

    End Sub

#Region " Operations"

    Public Overrides Sub Hide()
        MyBase.RibbonPageGroup.Visible = False
        MyBase.Visible = False

        ' Map providers are hidden and shown together with the panel.
        Call MapView.HideProviders

    End Sub

    Public Overrides Sub Show(aoRibbon As RibbonControl)
        MyBase.RibbonPageGroup.Visible = True
        MyBase.Visible = True

        Call MapView.ShowProviders

    End Sub

    ''' <summary>
    ''' Set the language
    ''' </summary>
    Public Overrides Sub SetLanguage()

    End Sub

    ''' <summary>
    ''' Clear map data
    ''' </summary>
    Public Overrides Sub ClearData()
        ' After this, UpdateData needs UpdateViewModel to run again, because ViewModel is Nothing.
        Me.MapView.DataContext = Nothing
        Me.ViewModel = Nothing
    End Sub


    ''' <summary>
    ''' Update the UIElement
    ''' </summary>
    ''' <param name="aoProject"></param>
    Public Overrides Sub UpdateData(aoProject As Project)

        'rem redraw the maps
        Call ViewModel.MapVM.UpdateModels()
        ' A hidden viewer still updates its models but skips the redraw.
        If Visible Then

            Call ViewModel.MapVM.RedrawMaps()

        End If
    End Sub


    ''' <summary>
    ''' Small little abstraction to prevent every call going through the base control
    ''' </summary>
    ''' <param name="aoViewModel"></param>
    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)
        ' The map view binds to MapVM, not to the ViewerVM itself; CType throws for any other view
        ' model type.
        ViewModel = CType(aoViewModel, ViewerVM)
        MapView.DataContext = ViewModel.MapVM
    End Sub

#End Region

End Class
