''' <summary>
''' Holds one 32-bit integer property value, registered with the base as DTInt32 of 4 bytes.
''' SetValue raises OnPropertyChanged only when the value differs, while Add always raises it, even
''' for 0. ValueMatches needs the other property to be a TGInt32 and compares raw values.
''' </summary>
Public Class TGInt32 : Inherits ValuePropertyNumeric(Of Integer)

#Region " Shared Members "

Public Sub New()
	Me.New(0, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer)
	Me.New(aiID, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer, ByVal asName As String)
	MyBase.New(aiID, asName, eDataType.DTInt32, 4)
End Sub

#End Region

#Region " Public Members "

	Public Sub Add(ByVal aiValue As Integer)
		Me.InternalValue += aiValue
		Me.OnPropertyChanged()
	End Sub

	Public Overrides Sub SetValue(ByVal aoValue As Integer)
		If Me.InternalValue <> aoValue Then
			Me.InternalValue = aoValue
			Me.OnPropertyChanged()
		End If
	End Sub

	Public Overrides Function ToString() As String
		' Format n0 groups digits and shows no decimals, so -4096 becomes -4,096 under an English
		' culture.
		Return Me.InternalValue.ToString("n0", System.Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Integer)) As Boolean

		Dim loComp As TGInt32 = TryCast(aoComparison, TGInt32)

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
