' Holds one System.Drawing.Color as a property registered as DTColor with an element size of 4,
' storing and notifying only when the new color differs under Color equality.
Option Strict On

Imports System.Drawing

Imports LORDATIX.Units

''' <summary>
''' A color value.
''' </summary>
Public Class TGColor

	Inherits ValueProperty(Of Color)

#Region " Constructors "

	Public Sub New()
		MyClass.New(0, "")
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, "")
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyBase.New(aiID, asName, eDataType.DTColor, 4)
	End Sub

#End Region

	Public Overrides Sub SetValue(ByVal aoValue As Color)
		If Not (InternalValue = aoValue) Then
			InternalValue = aoValue
			OnPropertyChanged()
		End If
	End Sub

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Color)) As Boolean
		' A Nothing comparison gives False instead of throwing.
		If aoComparison Is Nothing Then
			Return False

		Else
			Return (InternalValue = aoComparison.GetValue())

		End If
	End Function

End Class
