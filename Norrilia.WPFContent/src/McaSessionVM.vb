' Wraps one McaSession as a display row. The constructor copies the session's identifier and
' machine name and turns its creation time, update time and data count into strings in the current
' culture, so the row keeps those values even if the session changes later. IsChecked is the only
' property that can change afterwards.
Imports Norrilia.Readers

Public NotInheritable Class McaSessionVM
	Inherits LORDATIX.ObservableObject

	Private _ID As String
	Private _Machine As String
	Private _DateCreated As String
	Private _DateUpdated As String
	Private _DataCount As String
	Private mIsChecked As Boolean

	Public ReadOnly Property ID As String
		Get
			Return _ID
		End Get
	End Property

	Public ReadOnly Property Machine As String
		Get
			Return _Machine
		End Get
	End Property

	Public ReadOnly Property DateCreated As String
		Get
			Return _DateCreated
		End Get
	End Property

	Public ReadOnly Property DateUpdated As String
		Get
			Return _DateUpdated
		End Get
	End Property

	Public ReadOnly Property DataCount As String
		Get
			Return _DataCount
		End Get
	End Property

	Public Property IsChecked As Boolean
		Get
			Return mIsChecked
		End Get
		Set
			' Hands the field to the base Set along with the literal name, which has to stay equal
			' to the property name.
			MyBase.Set(mIsChecked, Value, "IsChecked")
		End Set
	End Property

	Public Sub New(aoSession As McaSession)
		_ID = aoSession.ID
		_Machine = aoSession.MachineName
		_DateCreated = aoSession.CreationDate.ToString(Globalization.CultureInfo.CurrentCulture)
		_DateUpdated = aoSession.LastUpdated.ToString(Globalization.CultureInfo.CurrentCulture)
		_DataCount = aoSession.DataCount.ToString(Globalization.CultureInfo.CurrentCulture)
		' Assigning through the property makes every new row start checked.
		IsChecked = True
	End Sub
End Class
