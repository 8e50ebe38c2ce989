' Lets the user pick one function filter by key for a Common.FunctionSelection model. The
' constructor turns the supplied keyed collection into a read-only list of name and key items,
' then calls Refresh, which selects the item whose key equals the model's FunctionKey while
' Loading is set; later selections by the user write the chosen key back to the model.
Imports LORDATIX

Public NotInheritable Class SelectionFilterV
End Class
Public NotInheritable Class SelectionFilterVM
    Inherits FilterItemVM

#Region "Properties"

#Region "Storage"

    Private _Loading As Boolean
    Private Property Loading As Boolean
        Get
            Return _Loading
        End Get
        Set(value As Boolean)
            _Loading = value
        End Set
    End Property

    Private ReadOnly Property Model As Common.FunctionSelection
    Public ReadOnly Property Functions As ObjectModel.ReadOnlyObservableCollection(Of UI.Win.ListItem(Of String))

#End Region

    Private mSelectedFunction As UI.Win.ListItem(Of String)
    Public Property SelectedFunction As UI.Win.ListItem(Of String)
        Get
            Return mSelectedFunction
        End Get
        Set(value As UI.Win.ListItem(Of String))
            If [Set](mSelectedFunction, value) Then
                ' Skipped during Refresh so the loaded key is not written back into the model.
                If Not Me.Loading Then Me.Model.FunctionKey.SetValue(value.Value)
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(ByVal aoSelectionModel As Object, ByVal aoFunctions As LORDATIX.Collections.ObservableKeyedCollection(Of String, Common.FunctionFilter))

        Me._Model = DirectCast(aoSelectionModel, Common.FunctionSelection)

        Dim loItemList As New ObjectModel.ObservableCollection(Of UI.Win.ListItem(Of String))
        For Each loItem In aoFunctions
            ' Each item shows the function's name and keeps its key as the value that
            ' SelectedFunction writes to the model.
            loItemList.Add(New UI.Win.ListItem(Of String)(loItem.Name.GetValue, loItem.Key))
        Next
        Me._Functions = New ObjectModel.ReadOnlyObservableCollection(Of UI.Win.ListItem(Of String))(loItemList)

        Me.Refresh()

    End Sub

#End Region

#Region "Functions"

    Public Overrides Sub Clear()
        'Shouldn't be clearing defines
    End Sub
    Public Overrides Sub Refresh()
        Me.Loading = True

        Me.SelectedFunction = Me.Functions.SingleOrDefault(Function(item As UI.Win.ListItem(Of String)) item.Value = Me.Model.FunctionKey.GetValue)

        Me.Loading = False
    End Sub

#End Region

End Class
