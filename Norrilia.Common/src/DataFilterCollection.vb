' Keyed, observable collection of DataFilter objects that is kept sorted by name. On insert it
' subscribes to each filter's Changed and NameChanged events and detaches them again on removal.
' It re-raises them as ItemChanged and ItemNameChanged, and re-sorts whenever a name changes.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Collections.Specialized

Imports LORDATIX.Collections

Public NotInheritable Class DataFilterCollection
	Inherits ObservableKeyedCollection(Of String, DataFilter)

#Region " Events "

	Public Event ItemChanged(ByVal asKey As String)

	Public Event ItemNameChanged()

#End Region

#Region " Event Handlers "

	Private Sub Item_Changed(ByVal asKey As String)
		RaiseEvent ItemChanged(asKey)
	End Sub

	''' <summary>
	''' A rename can move the filter, so the list is re-sorted before listeners hear of it.
	''' </summary>
	Private Sub Item_NameChanged()
		Me.Sort()
		RaiseEvent ItemNameChanged()
	End Sub

#End Region

#Region " Properties "

	''' <summary>
	''' Case-insensitive name lookup returning the first match, or Nothing; it shadows the base key
	''' indexer.
	''' </summary>
	Default Friend Shadows ReadOnly Property ItemByName(ByVal asName As String) As DataFilter
		Get

			For Each Item As DataFilter In Me
				If String.Equals(Item.Name.GetValue(), asName, StringComparison.OrdinalIgnoreCase) Then
					Return Item
				End If
			Next

			Return Nothing

		End Get
	End Property

#End Region

#Region " Methods "

	Public Function ContainsName(ByVal asName As String) As Boolean
		Return Me.Any(Function(item) String.Equals(item.Name.GetValue, asName, StringComparison.OrdinalIgnoreCase))
	End Function

	Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DataFilter)

		If item Is Nothing Then _
		Throw New ArgumentNullException(NameOf(item))

		AddHandler item.Changed, AddressOf Item_Changed
		AddHandler item.NameChanged, AddressOf Item_NameChanged
		' Notifications stay off during the base insert so that the single Add notification comes
		' after sorting; if the insert throws, the handlers are detached again. The Add
		' notification carries the Key, not the filter.
		Me.AllowNotifications = False
		Try
			MyBase.InsertItem(index, item)
		Catch
			RemoveHandler item.Changed, AddressOf Item_Changed
			RemoveHandler item.NameChanged, AddressOf Item_NameChanged
			Throw
		Finally
			Me.AllowNotifications = True
		End Try
		Me.Sort()
		Me.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item.Key))

	End Sub

	Protected Overrides Sub RemoveItem(ByVal index As Integer)
		RemoveHandler Me.Item(index).Changed, AddressOf Item_Changed
		RemoveHandler Me.Item(index).NameChanged, AddressOf Item_NameChanged
		MyBase.RemoveItem(index)
	End Sub

	''' <summary>
	''' Relies on the underlying Items list being a List(Of DataFilter); otherwise the DirectCast
	''' throws.
	''' </summary>
	Private Sub Sort()
		DirectCast(Me.Items, List(Of DataFilter)).Sort(New DataFilterComparer())
	End Sub

#End Region

End Class
