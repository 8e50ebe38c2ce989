''' <summary>
''' Holds one 16-bit integer property value, registered with the base as DTInt16 of 2 bytes.
''' SetValue raises OnPropertyChanged only on a real change, while Add always raises it, even for 0.
''' ValueMatches needs the other property to be a TGInt16 and compares raw values.
''' </summary>
Public Class TGInt16 : Inherits ValuePropertyNumeric(Of Short)


#Region " Shared Members "

Public Sub New()
	Me.New(0, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer)
	Me.New(aiID, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer, ByVal asName As String)
	MyBase.New(aiID, asName, eDataType.DTInt16, 2)
End Sub

#End Region

#Region " Public Members "

	Public Sub Add(ByVal aiValue As Short)
		Me.InternalValue += aiValue
		Me.OnPropertyChanged()
	End Sub

	Public Overrides Sub SetValue(ByVal aoValue As Short)
		If Me.InternalValue <> aoValue Then
			Me.InternalValue = aoValue
			Me.OnPropertyChanged()
		End If
	End Sub

	Public Overrides Function ToString() As String
		' Format n0 adds group separators and drops decimals, so 12345 shows as 12,345 under an
		' English culture.
		Return Me.InternalValue.ToString("n0", System.Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Short)) As Boolean

		Dim loComp As TGInt16 = TryCast(aoComparison, TGInt16)

		If loComp Is Nothing Then
			Return False
		Else
			Return Me.InternalValue = loComp.GetValue()
		End If

	End Function

#End Region

	''' <summary>
	''' An integer value carries no unit, as with TGByte, so any unit change or conversion is refused.
	''' </summary>
	Public Overrides Sub SetUnit(ByVal aiNewUnit As Units.eUnit, ByVal abConvert As Boolean)
		Throw New NotSupportedException()
	End Sub

End Class
