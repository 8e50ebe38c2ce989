' A checkable list entry that groups spot test view models under a key and display name. It
' carries a machine category, a chart flag and a pass visibility that are fixed at construction,
' so only the contents of Items change afterwards.
Imports LORDATIX
Imports LORDATIX.Collections
Imports Norrilia.Readers
Imports Norrilia.Common
Imports System.Windows

Public NotInheritable Class SpotTestGroupVM
    Inherits LORDATIX.UI.Win.CheckedListItem(Of String)

#Region "Properties"
    Friend ReadOnly Property MachineType As eMachineCategory
    Public ReadOnly Property CanChart As Boolean
    Public ReadOnly Property PassVisibility As Visibility = Visibility.Collapsed
    Public ReadOnly Property Items As ObservableItemCollection(Of SpotTestVM)
#End Region ' Properties

#Region "Constructors"
    Public Sub New(ByVal asKey As String, ByVal aiMachineType As eMachineCategory,
                   ByVal asName As String, ByVal abPassVisibility As Visibility,
                   ByVal abCanChart As Boolean)
        ' The base receives the name first and the key second, which is the reverse of this
        ' constructor's parameter order.
        MyBase.New(asName, asKey)
        _MachineType = aiMachineType
        _PassVisibility = abPassVisibility
        _CanChart = abCanChart
        _Items = New ObservableItemCollection(Of SpotTestVM)
    End Sub
#End Region ' Constructors

End Class
