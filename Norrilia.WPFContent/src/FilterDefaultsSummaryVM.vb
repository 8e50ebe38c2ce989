' View model for a filter-defaults summary that mirrors a Common.FilterDefaults model. Its comment
' text is copied in at construction and written back to the model on each accepted change. A
' command applies one of two unit managers, chosen from a two-entry unit list. The selected
' entry's integer value indexes the unit manager collection, so the constructor builds both
' collections in matching order.
Imports System.Collections.ObjectModel
Imports LORDATIX.UI.Win

Public NotInheritable Class FilterDefaultsSummaryVM : Inherits LORDATIX.ObservableObject

    Public ReadOnly Property ApplyUnits As GalaSoft.MvvmLight.CommandWpf.RelayCommand
    Private Function ApplyUnits_CanExecute() As Boolean
        Return SelectedUnitList IsNot Nothing
    End Function
    Private Sub ApplyUnits_Execute()
        If SelectedUnitList IsNot Nothing Then
            ' Value 0 (Metric) picks the first manager created in the constructor, and value 1
            ' (USCS) picks the second.
            Model.SetUnits(UnitManagers(SelectedUnitList.Value))
        End If
    End Sub

    Public Property Comments As String
        Get
            Return mComments
        End Get
        Set(ByVal value As String)
            If MyBase.Set(Of String)(mComments, value) Then
                Model.Comments.SetValue(value)
            End If
        End Set
    End Property
    Private mComments As String

    Public ReadOnly Property UnitList As Collection(Of ListItem(Of Integer))
    Public Property SelectedUnitList As ListItem(Of Integer)

    Private ReadOnly Property Model As Common.FilterDefaults
    Private ReadOnly Property UnitManagers As Collection(Of Common.UnitManager)

    Public Sub New(ByVal aoModel As Common.FilterDefaults)
        _ApplyUnits = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf ApplyUnits_Execute, AddressOf ApplyUnits_CanExecute)
        _Model = aoModel
        ' This must follow the _Model assignment, because the Comments setter writes through
        ' Model.
        Comments = aoModel.Comments.GetValue()
        _UnitManagers = New Collection(Of Common.UnitManager)

        Dim um As Common.UnitManager = New Common.UnitManager(True, CType(7, LORDATIX.Units.eUnit))
        UnitManagers.Add(um)
        um = New Common.UnitManager(False, CType(211, LORDATIX.Units.eUnit))
        UnitManagers.Add(um)

        'Unit Lists
        _UnitList = New Collection(Of ListItem(Of Integer))
        UnitList.Add(New ListItem(Of Integer)("Metric", 0))
        UnitList.Add(New ListItem(Of Integer)("USCS", 1))
    End Sub


End Class
