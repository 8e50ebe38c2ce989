Imports LORDATIX.Properties
Imports LORDATIX.Collections
Imports LORDATIX.Units

Public NotInheritable Class SpecThresholdCollection
  Inherits SortableCollection(Of SpecThreshold)
  Implements ComponentModel.INotifyPropertyChanged

  Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

  Private Enum eProperty
    None
    IsEnabled
  End Enum

  ''' <summary>
  ''' One band: Comparison1 against the item's own threshold, plus an optional bound taken from a
  ''' neighbouring item.
  ''' </summary>
  Private Class CacheItem
    Friend Property Threshold1 As Single
    Friend Property Comparison1 As Readers.eComparison
    Friend Property Threshold2 As Single
    Friend Property Comparison2 As Readers.eComparison

    Public Function Contains(ByVal afValue As Single) As Boolean
      Dim lbStatus As Boolean
      'Check matching criteria.
      lbStatus = ValuePassesThreshold(afValue, Me.Threshold1, Me.Comparison1)
      'If status is good and we have a second threshold specified then check the next threshold.
      If lbStatus AndAlso Comparison2 <> Readers.eComparison.Undefined Then
        lbStatus = ValuePassesThreshold(afValue, Me.Threshold2, Me.Comparison2)
      End If
      Return lbStatus
    End Function

    ''' <summary>
    ''' Undefined or any other comparison never passes, so an item with one matches no value.
    ''' </summary>
    Private Shared Function ValuePassesThreshold(ByVal afValue As Single, ByVal afThreshold As Single, ByVal aComparison As Readers.eComparison) As Boolean
      Dim lbResult As Boolean

      Select Case aComparison
        Case Readers.eComparison.Gt
          If (afValue > afThreshold) Then
            lbResult = True
          End If
        Case Readers.eComparison.EqGt
          If (afValue >= afThreshold) Then
            lbResult = True
          End If
        Case Readers.eComparison.Lt
          If (afValue < afThreshold) Then
            lbResult = True
          End If
        Case Readers.eComparison.EqLt
          If (afValue <= afThreshold) Then
            lbResult = True
          End If
        Case Else
          lbResult = False
      End Select

      Return lbResult
    End Function
  End Class

  ''' <summary>
  ''' Shared by every collection, so each constructor rewrites the same Name.
  ''' </summary>
  Private Shared _EmptyThreshold As New SpecThreshold
  Private _CategoryCache As New Dictionary(Of String, CacheItem)()
  Private _Properties As New PropertyCollection
  Private _IsEnabled As New TGBoolean(eProperty.IsEnabled, "IsEnabled")
  Private _ThresholdUnit As eUnit

  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return _Properties
    End Get
  End Property

  Public ReadOnly Property IsEnabled As TGBoolean
    Get
      Return _IsEnabled
    End Get
  End Property

  ''' <summary>
  ''' Empty record used to indicate no record.
  ''' </summary>
  Private Shared ReadOnly Property EmptyThreshold As SpecThreshold
    Get
      Return _EmptyThreshold
    End Get
  End Property

  ''' <summary>
  ''' A cache of thresholds and comparisons to allow optimized categorization.
  ''' </summary>
  Private ReadOnly Property CategoryCache As Dictionary(Of String, CacheItem)
    Get
      Return _CategoryCache
    End Get
  End Property

  ''' <summary>
  ''' Gets the threshold unit.
  ''' </summary>
  Public Property ThresholdUnit As eUnit
    Get
      Return _ThresholdUnit
    End Get
    Private Set(ByVal value As eUnit)
      _ThresholdUnit = value
    End Set
  End Property

  ''' <summary>
  ''' Gets an item based on its unique key.
  ''' </summary>
  ''' <param name="asKey">The unique key to lookup.</param>
  ''' <returns>If item exists corresponding item returned otherwise returns the EmptyThreshold.</returns>
  ''' <remarks>The EmptyThreshold is used to return no item as Nothing via indexer or functions will cause the expression editor to break so it is treated as an anomoly and avoided.  This item should not be deleted, its usage is transparent.</remarks>
  Public Function ItemByKey(asKey As String) As SpecThreshold
    Dim loItem As SpecThreshold
    If (String.IsNullOrEmpty(asKey)) Then
      loItem = EmptyThreshold
    Else
      ' An unknown key gives Nothing, and two items with the same key make SingleOrDefault throw.
      loItem = (From child As SpecThreshold In Me Where child.Key = asKey).SingleOrDefault
    End If
    Return loItem
  End Function

  Friend Sub New(ByVal initialUnit As eUnit)
    MyBase.New()
    Properties.Add(IsEnabled)
    EmptyThreshold.Name.SetValue(Norrilia.Languages.Strings.Undefined)
    Me.ThresholdUnit = initialUnit
    AddHandler Me.Properties.PropertyChanged, AddressOf PropertyChangedHandler
  End Sub

  Public Sub New()
    ' Unit 0 applies until UpdateCache finds a first item with units.
    MyClass.New(0)
  End Sub

  Private Sub PropertyChangedHandler(ByVal sender As PropertyBase, ByVal e As ComponentModel.PropertyChangedEventArgs)
    RaiseEvent PropertyChanged(Me, e)
  End Sub

  ''' <summary>
  ''' A missing node leaves everything unchanged. Items are replaced only when abIncludeItems is
  ''' set, and each Add re-sorts and rebuilds the cache.
  ''' </summary>
  Friend Sub Read(aoNavigator As Xml.XPath.XPathNavigator, abIncludeItems As Boolean)
    If (aoNavigator Is Nothing) Then
      Return
    End If
    LORDATIX.Properties.PropertiesXmlReader.LoadData(Properties, aoNavigator)

    If (abIncludeItems) Then
      Clear()
      For Each loChild As Xml.XPath.XPathNavigator In aoNavigator.Select("SpecThreshold")
        Dim loItem As New SpecThreshold
        loItem.Read(loChild)
        Add(loItem)
      Next
    End If
  End Sub

  Friend Sub Write(aoWriter As Xml.XmlWriter, abIncludeItems As Boolean)
    aoWriter.WriteAttributeString("Version", "1")
    PropertiesXmlWriter.Write(Properties, aoWriter)

    If (abIncludeItems) Then
      For Each loItem As SpecThreshold In Me
        aoWriter.WriteStartElement("SpecThreshold")
        loItem.Write(aoWriter)
        aoWriter.WriteEndElement()
      Next
    End If
  End Sub

  Protected Overrides Sub InsertItem(index As Integer, item As SpecThreshold)
    ' Sorting before the cache rebuild matters, because bounds come from neighbours by index.
    AddHandler item.PropertyChanged, AddressOf ItemChangedHandler
    MyBase.InsertItem(index, item)
    MyBase.Sort()
    UpdateCache()
  End Sub

  Protected Overrides Sub RemoveItem(index As Integer)
    ' Unhook while the index still refers to the item being removed.
    RemoveHandler Me.Item(index).PropertyChanged, AddressOf ItemChangedHandler
    MyBase.RemoveItem(index)
    MyBase.Sort()
    UpdateCache()
  End Sub

  Protected Overrides Sub ClearItems()
    ' Unhook every item before the list is emptied.
    For Each loItem As SpecThreshold In Me
      RemoveHandler loItem.PropertyChanged, AddressOf ItemChangedHandler
    Next
    MyBase.ClearItems()
    UpdateCache()
  End Sub

  Private Sub ItemChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
    MyBase.Sort()
    ' Colour and name do not affect bounds, so only other changes rebuild the cache. The re-sort
    ' above still runs for every change.
    If (e.PropertyName <> "Color" AndAlso e.PropertyName <> "Name") Then
      UpdateCache()
    End If
    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(String.Empty))
  End Sub

  ''' <summary>
  ''' Applies the specification to the data passed in and returns the threshold assigned to that data point.
  ''' </summary>
  ''' <param name="afValue">The threshold value to check.</param>
  ''' <returns>The matching threshold or Nothing if no threshold in the specification matches.</returns>
  Public Function Categorize(ByVal afValue As Single) As SpecThreshold
    ' The first cache entry whose band contains the value wins. Nothing is returned when no band
    ' matches, for example -1 against a lowest band of 0 EqGt.
    Dim loThreshold As SpecThreshold = Nothing
    For Each loItem As KeyValuePair(Of String, CacheItem) In CategoryCache
      If (loItem.Value.Contains(afValue)) Then
        loThreshold = ItemByKey(loItem.Key)
        Exit For
      End If
    Next
    Return loThreshold
  End Function

  Public Function Categorize(ByVal afValue As Single, ByVal aiUnit As eUnit) As SpecThreshold
    Dim loThreshold As SpecThreshold = Nothing

    If (aiUnit = ThresholdUnit) Then
      loThreshold = Categorize(afValue)
    Else
      'Convert value.
      Dim lfValue As Single
      ' If conversion fails, the result is Nothing rather than a band.
      If (UnitConversion.ConvertScalar(afValue, lfValue, aiUnit, ThresholdUnit)) Then
        loThreshold = Categorize(lfValue)
      End If
    End If

    Return loThreshold
  End Function

  ''' <summary>
  ''' Update the cache for to optimize the lookup.  Should not need to call this directly only if the thresholds are changed directly.
  ''' </summary>
  ''' <remarks>Should not need to call this directly only if the thresholds are changed directly.</remarks>
  Private Sub UpdateCache()
    ' Assumes items are in ascending order, as CompareTo gives, because each band is bounded by
    ' its neighbour.
    CategoryCache.Clear()
    If (Count = 0) Then
      Return
    End If

    'Determine the theshold unit.
    If (Me(0).Threshold.NumericInfo.HasUnits) Then
      ThresholdUnit = Me(0).Threshold.NumericInfo.Unit.ID
    End If

    For x As Integer = 0 To Count - 1
      Dim loCache As New CacheItem
      Dim loThreshold As SpecThreshold = Me(x)
      loCache.Comparison1 = loThreshold.Comparison.GetValue
      loCache.Threshold1 = loThreshold.Threshold.GetValue

      'Check if gt/ge
      'Bound it by the next item.
      If (loCache.Comparison1 = Readers.eComparison.Gt OrElse loCache.Comparison1 = Readers.eComparison.EqGt) Then
        'Look for comparison on next data point.
        If (x < Count - 1) Then
          Dim loNextThreshold As SpecThreshold = Me(x + 1)
          Select Case loNextThreshold.Comparison.GetValue
            Case Readers.eComparison.EqGt
              ' When the next item is EqGt, this band excludes its threshold. When the next item
              ' is Gt, this band gets EqLt, so the shared value stays here.
              loCache.Comparison2 = Readers.eComparison.Lt
            Case Readers.eComparison.Gt
              loCache.Comparison2 = Readers.eComparison.EqLt
            Case Else
          End Select
          loCache.Threshold2 = loNextThreshold.Threshold.GetValue
        End If
        'Check if lt/le
        'Look at previous to see if lt/le
        'Reference pervious if lt/le
      ElseIf (loCache.Comparison1 = Readers.eComparison.Lt OrElse loCache.Comparison1 = Readers.eComparison.EqLt) Then
        ' A Lt or EqLt band starts where the previous one ends, mirroring the case above.
        If (x > 0) Then
          Dim loPrevThreshold As SpecThreshold = Me(x - 1)
          Select Case loPrevThreshold.Comparison.GetValue
            Case Readers.eComparison.Lt
              loCache.Comparison2 = Readers.eComparison.EqGt
            Case Readers.eComparison.EqLt
              loCache.Comparison2 = Readers.eComparison.Gt
            Case Else
          End Select
          loCache.Threshold2 = loPrevThreshold.Threshold.GetValue
        End If
      End If

      CategoryCache.Add(loThreshold.Key, loCache)
    Next
  End Sub

  ''' <summary>
  ''' Creates a new instanced of the class with default values.  Default unit is applied.
  ''' </summary>
  Public Function CreateNew() As SpecThreshold
    Dim loSpec As New SpecThreshold()
    ' New items take the collection unit so they match the cache's unit.
    If (ThresholdUnit <> eUnit.Undefined) Then
      loSpec.Threshold.SetUnit(ThresholdUnit, False)
    End If
    Return loSpec
  End Function

End Class
