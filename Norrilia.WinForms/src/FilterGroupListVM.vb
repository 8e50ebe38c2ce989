' Wraps a WPF-side filter group list view model, which the constructor creates once, and passes
' filter libraries on to it through UpdateGroups.
Imports Norrilia.WPFContent
Public NotInheritable Class FilterGroupListVM
    Private mWPFModel As Norrilia.WPFContent.FilterGroupListVM

    Friend Property WPFModel As Norrilia.WPFContent.FilterGroupListVM
        Get
            Return mWPFModel
        End Get
        Private Set(value As Norrilia.WPFContent.FilterGroupListVM)
            mWPFModel = value
        End Set
    End Property

    Friend Sub UpdateGroups(aoLibrary As Common.FilterLibrary)

        ' Relies on the constructor having set WPFModel, so this never sees Nothing.
        WPFModel.Library = aoLibrary

    End Sub

    Public Sub New()
        WPFModel = New Norrilia.WPFContent.FilterGroupListVM
    End Sub
End Class
