' Holds one Byte as a numeric property registered as DTByte with an element size of 1. It stores
' and notifies only on change, has no unit, and matches only another TGByte.
Option Strict On

Imports LORDATIX.Units

''' <summary>
''' A byte value.
''' </summary>
Public Class TGByte

	Inherits ValuePropertyNumeric(Of Byte)

#Region " Constructors "

	Public Sub New()
		MyClass.New(0, "")
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, "")
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyBase.New(aiID, asName, eDataType.DTByte, 1)
	End Sub

#End Region

	Public Overrides Sub SetValue(ByVal aoValue As Byte)
		If InternalValue <> aoValue Then
			InternalValue = aoValue
			OnPropertyChanged()
		End If
	End Sub

	Public Overrides Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)
		' Every call fails, whatever abConvert is, so a byte value can never be given a unit.
		Throw New NotSupportedException()
	End Sub

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Byte)) As Boolean
		Dim loNumeric As TGByte = TryCast(aoComparison, TGByte)

		If loNumeric IsNot Nothing Then
			Return (InternalValue = loNumeric.GetValue())

		Else
			Return False

		End If
	End Function

End Class
