' Orders data filters by name, ordinally and case-sensitively, with Nothing placed first.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

Imports LORDATIX.Collections

Friend NotInheritable Class DataFilterComparer
	Implements IComparer(Of DataFilter)

	Public Function Compare(x As DataFilter, y As DataFilter) As Integer Implements IComparer(Of DataFilter).Compare
		If x Is Nothing Then
			If y Is Nothing Then
				Return 0
			Else
				Return -1
			End If
		ElseIf y Is Nothing Then
			Return 1
		Else
			' Ordinal order puts "Zeta" before "alpha", because uppercase letters have lower code
			' points.
			Return String.Compare(x.Name.GetValue(), y.Name.GetValue(), StringComparison.Ordinal)
		End If
	End Function
End Class
