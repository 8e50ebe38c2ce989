''' <summary>
''' A string property that takes one write: once SetValue succeeds, HasData is set and any later
''' SetValue throws InvalidOperationException.
''' </summary>
Public Class TGReadOnlyString : Inherits TGString

#Region " Shared Members "

Protected Property HasData() As Boolean
	Get
		Return mHasData
	End Get
	Private Set(ByVal Value As Boolean)
		mHasData = Value
	End Set
End Property
Private mHasData As Boolean

Public Sub New(ByVal aiID As Integer, ByVal asName As String)
	MyBase.New(aiID, asName)
End Sub

#End Region

	Public Overrides Sub SetValue(ByVal aoValue As String)

		If Me.HasData Then
			Throw New InvalidOperationException("Cannot write to property that already has data.")
		Else
			MyBase.SetValue(aoValue)
			' Set only after the base write returns, so a write that throws leaves the property
			' writable.
			Me.HasData = True
		End If

	End Sub

End Class
