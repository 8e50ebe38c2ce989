' An integer property that stores an eTimeFilterSource as its Int32 value, converting on get and
' set, and gives each of the five options a localized display string.
Imports LORDATIX.Properties
Imports Norrilia.Languages

''' <summary>
''' Time filter option as a property
''' </summary>
Public NotInheritable Class TimeFilterSource
  Inherits TGInt32

  Friend Sub New(ByVal aiID As Int32, ByVal asName As String)
    MyBase.New(aiID, asName)
  End Sub

  Public Shadows Function GetValue() As eTimeFilterSource
    Return CType(MyBase.InternalValue, eTimeFilterSource)
  End Function

  Public Overloads Sub SetValue(ByVal aoValue As eTimeFilterSource)
    MyBase.SetValue(CInt(aoValue))
  End Sub

  Public Overloads Function ToString() As String
    Return TimeFilterSource.ToString(GetValue)
  End Function

  Public Shared Overloads Function ToString(ByVal Value As eTimeFilterSource) As String
    Select Case Value
      Case eTimeFilterSource.Range : Return Strings.TimeFilterIncludeRange
      Case eTimeFilterSource.SpecificDate : Return Strings.TimeFilterIncludeDate
      Case eTimeFilterSource.None : Return Strings.TimeFilterNone
      Case eTimeFilterSource.ExcludeDate : Return Strings.TimeFilterExcludeDate
      Case eTimeFilterSource.ExcludeRange : Return Strings.TimeFilterExcludeRange
      ' Any value outside the five listed options gives an empty string.
      Case Else : Return String.Empty
    End Select
  End Function

End Class
