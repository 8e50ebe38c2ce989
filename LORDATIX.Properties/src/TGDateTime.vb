' Holds one Date as a property registered as DTDateTime with an element size of 8, and formats it
' with a date format taken from the current culture when the object is built. Setting a date equal
' to the stored one raises no change notification.
Option Strict On

Imports System.Globalization

Imports LORDATIX.Units

Public Class TGDateTime
	Inherits ValueProperty(Of Date)

	#Region " Constructors "

	''' <summary>
	''' Set once in the constructor and never reassigned, so culture changes after construction do
	''' not affect formatting.
	''' </summary>
	Private _DisplayFormat As DateTimeFormatInfo

	Public Sub New()
		MyClass.New(0, String.Empty)
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, String.Empty)
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)

		MyBase.New(aiID, asName, eDataType.DTDateTime, 8)
		_DisplayFormat = New System.Globalization.CultureInfo(CultureInfo.CurrentCulture.Name).DateTimeFormat

	End Sub

	#End Region

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Returns the time format to be used for display.
	''' </summary>
	''' --------------------------------------------------------------------------------
	Public ReadOnly Property DisplayFormat() As DateTimeFormatInfo
		Get
			Return _DisplayFormat
		End Get
	End Property


	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Sets value.
	''' </summary>
	Public Overrides Sub SetValue(ByVal aoValue As Date)
		If InternalValue <> aoValue Then
			InternalValue = aoValue
			OnPropertyChanged()
		End If
	End Sub

	Public Overloads Function ToString(ByVal asFormat As String) As String
		' The format string's patterns and names come from DisplayFormat, not from the thread's
		' culture at call time.
		Return InternalValue.ToString(asFormat, DisplayFormat)
	End Function

	Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of Date)) As Boolean
		If aoComparison Is Nothing Then
			Return False

		Else
			Return (InternalValue = aoComparison.GetValue())

		End If
	End Function

End Class
