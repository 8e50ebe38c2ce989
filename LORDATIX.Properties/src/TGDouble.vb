' Holds one Double that may carry a unit and an enforced decimal precision. Every stored value
' passes through ProcessValue for rounding. The unit-aware GetValue and SetValue convert between
' the caller's unit and the property's unit with UnitConversion.ConvertScalar. SetUnit can convert
' the stored number before swapping units, and ValueMatches compares two properties in this
' property's unit.
Option Strict On

Imports LORDATIX.Units

''' <summary>
''' A double-precision floating-point value.
''' </summary>
Public Class TGDouble

	Inherits ValuePropertyNumeric(Of Double)

#Region " Constructors "

	Public Sub New()
		MyClass.New(0, "")
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, "")
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyBase.New(aiID, asName, eDataType.DTDouble, 8)
	End Sub

#End Region

	''' <summary>
	''' eUnit.None is accepted only when the property has no unit or its unit ID is None. A unitless
	''' property rejects any other unit, and a failed conversion throws ArithmeticException.
	''' </summary>
	Public Overloads Function GetValue(ByVal aiUnitID As eUnit) As Double
		If NumericInfo.HasUnits Then
			If aiUnitID = eUnit.None Then
				If NumericInfo.Unit.ID = eUnit.None Then
					Return InternalValue

				Else
					Throw New ArgumentException("None not allowed.", NameOf(aiUnitID))

				End If

			Else
				Dim liReturn As Double

				If UnitConversion.ConvertScalar(InternalValue, liReturn, NumericInfo.Unit.ID, aiUnitID) Then
					GetValue = liReturn

				Else
					Throw New ArithmeticException()

				End If

			End If

		Else
			If aiUnitID = eUnit.None Then
				Return InternalValue

			Else
				Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))

			End If

		End If
	End Function

	Public Overrides Sub SetValue(ByVal aoValue As Double)
		' Rounding happens before the change test. With precision 2 and a stored 1.23, setting
		' 1.234 rounds to 1.23 and raises no notification.
		Dim loValue As Double = ProcessValue(aoValue)

		If Not (InternalValue = loValue) Then
			InternalValue = loValue
			OnPropertyChanged()
		End If
	End Sub

	Public Overloads Sub SetValue(ByVal Value As Double, ByVal aiUnitID As eUnit)
		Dim liValue As Double

		If aiUnitID = eUnit.None Then
			If NumericInfo.Unit Is Nothing Then
				SetValue(Value)

			Else
				Throw New ArgumentException("None not allowed.", NameOf(aiUnitID))

			End If

		ElseIf NumericInfo.Unit Is Nothing Then
			Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))

		ElseIf UnitConversion.ConvertScalar(Value, liValue, aiUnitID, NumericInfo.Unit.ID) Then
			SetValue(liValue)

		End If
	End Sub

	Public Overrides Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)
		Dim loNewValue As Double

		' The stored number is converted while the old unit is still set, because ConvertScalar
		' needs it as the source. With abConvert False the number is kept and simply read in the
		' new unit.
		If abConvert AndAlso NumericInfo.Unit IsNot Nothing AndAlso UnitConversion.ConvertScalar(InternalValue, loNewValue, NumericInfo.Unit.ID, aiNewUnit) Then
			InternalValue = ProcessValue(loNewValue)

		End If

		If aiNewUnit = eUnit.None Then
			NumericInfo.Unit = Nothing

		Else
			NumericInfo.Unit = UnitConversion.Units(aiNewUnit)

		End If

		' Ensure the display format is updated.
		NumericInfo.UpdateDisplayFormat = True

	End Sub

	Private Function ProcessValue(ByVal aoValue As Double) As Double
		Dim liDecimal As Decimal
		Dim liValue As Double
		Dim liPrecision As Integer

		liValue = aoValue
		liPrecision = NumericInfo.DefinedPrecision

		' MSDN says Decimal can handle 28 decimal digits.
		If NumericInfo.EnforcePrecision AndAlso liPrecision >= 0 AndAlso liPrecision <= 28 AndAlso aoValue.IsValid Then
			' So 28 digits *after* the decimal point would be possible
			' in the theoretical case shown :-)
			liDecimal = CDec(aoValue)
			' Decimal.Round rounds half to even, so at precision 2 the value 2.345 becomes 2.34
			' and 2.355 becomes 2.36.
			liDecimal = Decimal.Round(liDecimal, liPrecision)
			liValue = CDbl(liDecimal)

		End If

		Return liValue

	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Double)) As Boolean
		Dim loNumeric As TGDouble = TryCast(aoComparison, TGDouble)

		If loNumeric Is Nothing Then
			Return False

		ElseIf NumericInfo.HasUnits Then

			If loNumeric.NumericInfo.HasUnits Then
				If NumericInfo.Unit.ID = loNumeric.NumericInfo.Unit.ID Then
					Return (InternalValue = loNumeric.GetValue())

				Else

					Try
						' The units differ, so the other value is converted into this unit and
						' compared exactly. Any exception from that conversion counts as no match.
						Return (InternalValue = loNumeric.GetValue(NumericInfo.Unit.ID))

					Catch
						Return False

					End Try

				End If

			Else
				Return False

			End If

		Else

			If loNumeric.NumericInfo.HasUnits Then
				Return False

			Else
				Return (InternalValue = loNumeric.GetValue())

			End If

		End If
	End Function

End Class
