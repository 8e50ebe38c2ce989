' Abstract base for filter view models; every subclass must supply Clear and Refresh.
Imports LORDATIX.UI.Win

Public MustInherit Class FilterItemVM
    Inherits ViewModelBase2

#Region " Constructors "
    Protected Sub New()
    End Sub
#End Region

    Public MustOverride Sub Clear()
    Public MustOverride Sub Refresh()
End Class '=== class FilterItemVM
