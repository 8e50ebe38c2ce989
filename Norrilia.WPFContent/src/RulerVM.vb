' Bindable state for a ruler overlay: a text that starts empty and a Visibility that starts
' collapsed. Each setter passes its backing field and property name to the inherited SetProperty.
Imports System.Windows
Imports LORDATIX

Public NotInheritable Class RulerVM
    Inherits ObservableObject

    Private mText As String = String.Empty
    Private mVisibility As Visibility = Visibility.Collapsed

#Region " Properties "

    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            SetProperty(mText, value, "Text")
        End Set
    End Property

    Public Property Visibility() As Visibility
        Get
            Return mVisibility
        End Get
        Set(ByVal value As Visibility)
            SetProperty(mVisibility, value, "Visibility")
        End Set
    End Property

#End Region

End Class
