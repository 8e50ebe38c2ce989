''' <summary>
''' Holds one single-precision value with an optional unit kept in NumericInfo, using
''' UnitConversion.ConvertScalar whenever a value is read, written or re-expressed in another unit.
''' The plain SetValue is the one store path that Add and the unit overload funnel into; it rounds
''' through ProcessValue and raises OnPropertyChanged only when the stored value changes. SetUnit
''' may convert the stored value before switching the unit and always flags the display format for
''' refresh.
''' </summary>
Public Class TGSingle : Inherits ValuePropertyNumeric(Of Single)


#Region " Shared Members "

Public Sub New()
	Me.New(0, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer)
	Me.New(aiID, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer, ByVal asName As String)
	MyBase.New(aiID, asName, eDataType.DTSingle, 4)
End Sub

#End Region

	Public Overloads Function GetValue(ByVal aiUnitID As Units.eUnit) As Single
		If Me.NumericInfo.HasUnits Then
			If aiUnitID = Units.eUnit.None Then
				If Me.NumericInfo.Unit.ID = Units.eUnit.None Then
					Return Me.InternalValue
				Else
					Throw New ArgumentException("None not allowed.", NameOf(aiUnitID))
				End If
			Else
				Dim lfValue As Single
				' A failed conversion throws ArithmeticException here, which ValueMatches catches
				' and treats as no match.
				If Units.UnitConversion.ConvertScalar(Me.InternalValue, lfValue, Me.NumericInfo.Unit.ID, aiUnitID) Then
					Return lfValue
				Else
					Throw New ArithmeticException
				End If
			End If
		Else
			If aiUnitID = Units.eUnit.None Then
				Return Me.InternalValue
			Else
				Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))
			End If
		End If
	End Function

	Public Overrides Sub SetValue(ByVal aoValue As Single)

		' New values are rounded before the change check, so 1.004 at precision 2 equals a stored
		' 1.00 and fires nothing.
		Dim lfNewValue As Single = ProcessValue(aoValue)

		If Me.InternalValue <> lfNewValue Then
			Me.InternalValue = lfNewValue
			Me.OnPropertyChanged()
		End If

	End Sub

	Public Overloads Sub SetValue(ByVal Value As Single, ByVal aiUnitID As Units.eUnit)

		Dim lfNewValue As Single

		If aiUnitID = Units.eUnit.None Then
			If Me.NumericInfo.Unit Is Nothing Then
				Me.SetValue(Value)
			Else
				Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))
			End If
		ElseIf Me.NumericInfo.Unit Is Nothing Then
			Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))
		ElseIf Units.UnitConversion.ConvertScalar(Value, lfNewValue, aiUnitID, Me.NumericInfo.Unit.ID) Then
			Me.SetValue(lfNewValue)
		End If

	End Sub

	Public Sub Add(ByVal aiValue As Single)
		' Passing through SetValue means the sum is rounded, and adding 0 raises nothing.
		Me.SetValue(Me.InternalValue + aiValue)
	End Sub

	Public Overloads Function ToString() As String
		Return Me.InternalValue.ToString("n", Me.NumericInfo.DisplayFormat)
	End Function

	Public Overloads Function ToString(ByVal aiUnit As Units.eUnit) As String
		Return Me.GetValue(aiUnit).ToString("n", Me.NumericInfo.DisplayFormat)
	End Function

	Public Overloads Function ToString(ByVal aFormat As String) As String
		Return Me.InternalValue.ToString(aFormat, System.Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Overrides Sub SetUnit(ByVal aiNewUnit As Units.eUnit, ByVal abConvert As Boolean)

		Dim lfValue As Single

		' If conversion is off, there is no current unit, or the conversion fails, the old number
		' stays but the unit still changes below.
		If abConvert AndAlso Me.NumericInfo.Unit IsNot Nothing AndAlso Units.UnitConversion.ConvertScalar(Me.InternalValue, lfValue, Me.NumericInfo.Unit.ID, aiNewUnit) Then
			Me.InternalValue = ProcessValue(lfValue)
		End If

		If aiNewUnit = Units.eUnit.None Then
			Me.NumericInfo.Unit = Nothing
		Else
			Me.NumericInfo.Unit = Units.UnitConversion.Units(aiNewUnit)
		End If

		Me.NumericInfo.UpdateDisplayFormat = True

	End Sub

	Private Function ProcessValue(ByVal aoValue As Single) As Single

		Dim lfNewValue As Single = aoValue
		Dim liPrecision As Integer = Me.NumericInfo.DefinedPrecision

		' The 0 to 28 bounds are the decimal places Decimal.Round accepts; it rounds midpoints to
		' even, so 0.125 at precision 2 becomes 0.12.
		If Me.NumericInfo.EnforcePrecision AndAlso
			liPrecision >= 0 AndAlso liPrecision <= 28 AndAlso
			aoValue.IsValid Then
			lfNewValue = CType(Decimal.Round(CDec(aoValue), liPrecision), Single)
		End If

		Return lfNewValue

	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Single)) As Boolean

		Dim loComp As TGSingle = TryCast(aoComparison, TGSingle)

		If loComp Is Nothing Then
			Return False
		Else
			' A value with a unit never matches one without, in either direction.
			If Me.NumericInfo.HasUnits Then
				If loComp.NumericInfo.HasUnits Then
					If Me.NumericInfo.Unit.ID = loComp.NumericInfo.Unit.ID Then
						Return Me.InternalValue = loComp.GetValue()
					Else
						Try
							Return Me.InternalValue = loComp.GetValue(Me.NumericInfo.Unit.ID)
						Catch
							Return False
						End Try
					End If
				Else
					Return False
				End If
			Else
				If loComp.NumericInfo.HasUnits Then
					Return False
				Else
					Return Me.InternalValue = loComp.GetValue()
				End If
			End If
		End If

	End Function

End Class
