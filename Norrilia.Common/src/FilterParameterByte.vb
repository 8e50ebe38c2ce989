' A filter that narrows a list of matched row indexes to those rows whose byte value, for the
' chosen variable, is one of the selected byte values. All settings live in the base class's
' property collection, keyed by eProperty. The constructor registers them and sets the default
' comparison. Filter reads a byte column from the view and rewrites the caller's index list in
' place. Matches compares two filters' selections regardless of order. Read loads saved XML, fills
' in SelectAll when it is absent and then revalidates; Copy clones through CopyTo.
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Define filter parameter that compares a byte value against a list of bytes
''' </summary>
Public NotInheritable Class FilterParameterByte
  Inherits FilterBase

#Region "Members"
  ''' <summary>
  ''' These values are the property IDs used in the collection and in saved XML. Counting on from
  ''' SelectedValues = 11 gives SelectAll = 14, which Read looks for, so renumbering would break
  ''' loading of existing data.
  ''' </summary>
  Private Enum eProperty
    None = 0
    Variable
    Comparison
    IsApplicable = 7
    SelectedValues = 11
    Name
    IsSelected
    SelectAll
  End Enum

#End Region

#Region "Properties"

  Public ReadOnly Property Comparison() As Comparison
    Get
      Return Properties.ItemAs(Of Comparison)(eProperty.Comparison)
    End Get
  End Property

  Public ReadOnly Property SelectedValues() As TGByteArray
    Get
      Return Properties.ItemAsByteArray(eProperty.SelectedValues)
    End Get
  End Property

  Public Overloads Overrides ReadOnly Property IsApplicable() As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsApplicable)
    End Get
  End Property

  Public Overrides ReadOnly Property IsConfigured() As Boolean
    Get
      Return Comparison.GetValue <> eComparison.None
    End Get
  End Property

  Public Overrides ReadOnly Property IsSelected() As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsSelected)
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As TGString
    Get
      Return Properties.ItemAsString(eProperty.Name)
    End Get
  End Property

  Public ReadOnly Property SelectAll() As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.SelectAll)
    End Get
  End Property

  Public Overloads Overrides ReadOnly Property Variable() As FilterVariable
    Get
      Return Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
    End Get
  End Property

#End Region

#Region "Methods"

#Region "Constructors"
  Friend Sub New()
    MyBase.New()

    Properties.Add(New FilterVariable(eProperty.Variable, "Variable"))
    Properties.Add(New Comparison(eProperty.Comparison, "Comparison"))

    Properties.Add(eProperty.IsApplicable, "IsApplicable", eDataType.Boolean)
    Properties.Add(eProperty.SelectedValues, "SelectedValues", eDataType.ByteArray)
    Properties.Add(eProperty.Name, "Name", eDataType.String)
    Properties.Add(eProperty.IsSelected, "IsSelected", eDataType.Boolean)
    Properties.Add(eProperty.SelectAll, "SelectAll", eDataType.Boolean)

    ' Notifications are off while the default comparison is set, so building the object raises no
    ' change notifications.
    Properties.AllowNotifications = False

    Comparison.SetValue(eComparison.In)
    Properties.AllowNotifications = True

  End Sub
#End Region


  ''' <summary>
  ''' The filter will compare an incoming set of indexes against the parameter
  ''' </summary>
  Friend Overrides Function Filter(ByVal aoView As MachineDataView, ByVal aoMatchedIndexes As FixedList(Of Int32),
                                   ByVal aoFilterInputs As FilterInputs) As Boolean

    ' When SelectAll is true, the matched list passes through untouched.
    If SelectAll.GetValue = False Then
      ' An explicit selection that is empty removes every match, so no row passes.
      If SelectedValues.Length = 0 Then
        aoMatchedIndexes.Clear()
        Return True
      End If

      Dim laValues() As Byte
      Select Case Variable.GetValue

        Case eFilterVariable.RollerDirection
          laValues = aoView.GetDataBytes(eDataSource.RollerDirection)

        Case eFilterVariable.SensorLocation
          laValues = aoView.GetDataBytes(eDataSource.SensorLocation)


        Case eFilterVariable.CompactionMode
          laValues = aoView.GetDataBytes(eDataSource.CompactionMode)

        ' Variables with no byte column get an empty array, and the check below then leaves the
        ' matches unchanged.
        Case Else
          laValues = Array.Empty(Of Byte)()
      End Select

      If laValues.Length <= 0 Then
        Return True
      End If

      ' The current matches are captured before the list is emptied and refilled from position 0.
      ' Each index read is written back at most once, so kept indexes stay in their original
      ' order. Example: matches [2,5,9], column values 1, 3 and 1 at those rows, allowed {1} gives
      ' [2,9].
      Dim loList As ArraySegment(Of Int32) = aoMatchedIndexes.AsSegment
      aoMatchedIndexes.Truncate(0)

      Dim loAllowed() As Byte = SelectedValues.GetValues
      For Each liIndex As Int32 In loList
        For Each liValue In loAllowed
          ' The column is indexed by row index, so every matched index must lie within the
          ' column's length.
          If laValues(liIndex) = liValue Then
            aoMatchedIndexes.UnsafeAdd(liIndex)
            Exit For
          End If
        Next
      Next

    End If
    ' The result is carried by aoMatchedIndexes; the return value is True on every path.
    Return True

  End Function

  Friend Overrides Function Matches(ByVal aoComparison As FilterBase) As Boolean
    If aoComparison Is Nothing Then Return False
    ' CType throws InvalidCastException if the other filter is of a different type.
    Dim loComparison As FilterParameterByte = CType(aoComparison, FilterParameterByte)

    If SelectAll.GetValue AndAlso loComparison.SelectAll.GetValue Then Return True
    ' Only SelectAll and the selected values take part in the comparison; Variable and Comparison
    ' are not checked.
    If SelectAll.GetValue <> loComparison.SelectAll.GetValue Then Return False

    ' sort the arrays for a fair comparison
    Dim lasArray1() As Byte = SelectedValues.GetValues
    ' Sorting makes order irrelevant, so {3,1} matches {1,3}. Duplicates still count, so {1,1}
    ' does not match {1}.
    Array.Sort(lasArray1)
    Dim lasArray2() As Byte = loComparison.SelectedValues.GetValues
    Array.Sort(lasArray2)

    If Linq.Enumerable.SequenceEqual(lasArray1, lasArray2) = False Then Return False

    Return True
  End Function

  Friend Overrides Sub Read(ByVal aoXML As System.Xml.XPath.XPathNavigator, ByVal abReadKey As Boolean)
    If abReadKey Then
      Dim loAttribute As XPathNavigator
      ' The Key attribute is read only when the caller asks for it.
      loAttribute = aoXML.SelectSingleNode("@Key")
      If loAttribute IsNot Nothing Then
        Key = loAttribute.Value
      End If
    End If

    PropertiesXmlReader.LoadData(Properties, aoXML)

    ' Check for older versions which do not have the SelectAll property
    MyBase.AllowEvents = False
    ' Saved data without property 14 (SelectAll) gets SelectAll set to False. Events stay
    ' suppressed for this change and for the validation below.
    If aoXML.SelectSingleNode("Property[@ID=14]") Is Nothing Then
      SelectAll.SetValue(False)
    End If

    Validate()
    MyBase.AllowEvents = True

  End Sub

  ''' <summary>
  ''' The filter is valid when SelectAll is on or at least one value is selected. An explicit empty
  ''' selection is invalid.
  ''' </summary>
  Protected Overrides Sub Validate()
    If SelectAll.GetValue Then
      IsValid = True
      Return
    End If

    If SelectedValues.Length = 0 Then
      IsValid = False
      Return
    End If

    IsValid = True
  End Sub

  Friend Overloads Overrides Function Copy(ByVal abUseNewKeys As Boolean) As FilterBase
    Dim loNewParameter As New FilterParameterByte
    CopyTo(loNewParameter, abUseNewKeys)
    Return loNewParameter
  End Function

#End Region

End Class
