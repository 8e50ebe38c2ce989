' Small value types used by the map views: a fixed zoom level and centre, an entry for opening an
' external map with an icon and a command, and the arguments a handler fills to supply a viewport
' or cancel an attribution.
Imports System.Windows.Media
Imports GalaSoft
Imports Telerik.Windows.Controls.Map

Public Class ZoomWindow

    ''' <summary>
    ''' Latitude and longitude are stored as a Telerik Location, and neither value is range-checked.
    ''' </summary>
    Friend Sub New(ByVal aiZoomLevel As Integer, ByVal afLatitude As Double, ByVal afLongitude As Double)
        _ZoomLevel = aiZoomLevel
        _Center = New Telerik.Windows.Controls.Map.Location(afLatitude, afLongitude)
    End Sub

#Region "Zoom and Position"

    Friend ReadOnly Property ZoomLevel As Integer
        Get
            Return _ZoomLevel
        End Get
    End Property
    Private _ZoomLevel As Integer

    Friend ReadOnly Property Center As Telerik.Windows.Controls.Map.Location
        Get
            Return _Center
        End Get
    End Property
    Private _Center As Telerik.Windows.Controls.Map.Location

#End Region

End Class

Public NotInheritable Class ExternalMap

    Public Sub New(ByVal asKey As String, ByVal asText As String, ByVal asTooltip As String, ByVal asImageName As String, ByVal aoExecute As Action(Of String))
        _Key = asKey
        ' The image is loaded from a resource URI built from asImageName.
        _Image = New Imaging.BitmapImage(WpfResources.CreateResourceURI(asImageName))
        _Text = asText
        _Tooltip = asTooltip
        ' Passing False for keepTargetAlive makes the command hold aoExecute's target weakly, so
        ' that target must be kept alive elsewhere for the command to fire.
        _Command = New MvvmLight.CommandWpf.RelayCommand(Of String)(aoExecute, False)
    End Sub

    Public ReadOnly Property Key As String
    Public ReadOnly Property Text As String
    Public ReadOnly Property Tooltip As String
    Public ReadOnly Property Image As Imaging.BitmapImage
    Public ReadOnly Property Command As MvvmLight.CommandWpf.RelayCommand(Of String)
End Class

Friend NotInheritable Class MapAttributionEventArgs
    Inherits EventArgs

    Public Property Cancel As Boolean

    Public Property Viewport As LocationRect
End Class
