' Holds one Boolean as a property with an ID and name, registered as DTBoolean with an element
' size of 4, and shows it as the localized Yes or No resource string.
Option Strict On

Imports LORDATIX.Units

Public Class TGBoolean

	Inherits ValueProperty(Of Boolean)

	#Region " Constructors "

	Public Sub New()
		MyClass.New(0, "")
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, "")
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyBase.New(aiID, asName, eDataType.DTBoolean, 4)
	End Sub

	#End Region

	Public Overrides Sub SetValue(ByVal aoValue As Boolean)
		' Only a real change stores the value and raises the change notification, so setting the
		' same value again does nothing.
		If Not (InternalValue = aoValue) Then
			InternalValue = aoValue
			OnPropertyChanged()
		End If
	End Sub

	Public Overloads Function ToString() As String
		If InternalValue Then
			Return LORDATIX.Properties.Resources.Strings.Yes

		Else
			Return LORDATIX.Properties.Resources.Strings.No

		End If
	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Boolean)) As Boolean
		Return (InternalValue = aoComparison.GetValue)
	End Function

End Class
