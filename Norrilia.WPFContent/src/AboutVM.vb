Option Explicit On

''' About window view model.
Public NotInheritable Class AboutVM

#Region "Constructor"

    ''' Constructor - Sets the product name and version.
    Public Sub New()
        ' Built once, with a single space between the name and the version. The property never
        ' changes afterwards, so no change notice is raised.
        _ProductName = Norrilia.Languages.Strings.AppName & " " & Norrilia.Common.Utils.ProductVersion()

    End Sub

#End Region

#Region "Properties"

    Private _ProductName As String
    ''' Gets the Norrilia product name with version(ex. Norrilia 4.0.0.0).
    Public ReadOnly Property ProductName() As String
        Get
            Return Me._ProductName
        End Get
    End Property

#End Region

End Class 'AboutVM
