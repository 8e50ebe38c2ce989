' Keeps a sorted set of price bands (SpecPricing) and turns a measured value into a price
' adjustment, and defines a family of spec targets that describe allowed ranges. Every insert,
' removal or item property change re-sorts the collection and then rebuilds a private cache keyed
' by each item's Key. CalculatePriceAdjustment searches that cache for the band containing the
' value and returns a flat or linearly interpolated adjustment, or NaN when nothing matches. The
' SpecTarget classes each register their property objects in a shared PropertyCollection, which
' drives change notification and XML read/write.
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Properties
Imports LORDATIX.Units

Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Owns its SpecPricing items: it hooks their change events when they are added and keeps
''' CategoryCache in step with the item list, so the cache is only valid after the
''' Sort-then-UpdateCache sequence has run.
''' </summary>
Public NotInheritable Class SpecPricingCollection
    Inherits LORDATIX.Collections.SortableCollection(Of SpecPricing)
    Implements ComponentModel.INotifyPropertyChanged


    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Holds the collection-level settings (currently just IsEnabled); both XML reading/writing and
    ''' change relaying go through it.
    ''' </summary>
    Private ReadOnly Property Properties As PropertyCollection

    Public ReadOnly Property IsEnabled As TGBoolean

    ''' <summary>
    ''' Returned by ItemByKey for an empty or null key, so callers get a shared SpecPricing rather
    ''' than a search result.
    ''' </summary>
    Private Shared ReadOnly Property EmptyThreshold As New SpecPricing


    Friend Sub New()
        Me.New(eUnit.NONE)
    End Sub

    ''' <summary>
    ''' IsEnabled must be added to Properties before the handler is attached and before any Read,
    ''' because PropertiesXmlReader and PropertiesXmlWriter only see what is in the collection.
    ''' </summary>
    Friend Sub New(initialUnit As eUnit)
        MyBase.New()
        _Properties = New PropertyCollection

        _IsEnabled = New TGBoolean(eProperty.IsEnabled, NameOf(IsEnabled))
        Properties.Add(IsEnabled)

        Me.ThresholdUnit = initialUnit

        ' Relays every setting change as this collection's own PropertyChanged with the original
        ' event args.
        AddHandler Properties.PropertyChanged, AddressOf PropertyChangedHandler
    End Sub

    ''' <summary>
    ''' SingleOrDefault returns Nothing when no item has the key and throws when more than one does,
    ''' so keys are expected to be unique.
    ''' </summary>
    Public Function ItemByKey(asKey As String) As SpecPricing
        If String.IsNullOrEmpty(asKey) Then Return EmptyThreshold
        Return Me.SingleOrDefault(Function(child) child.Key = asKey)
    End Function

    Private Sub PropertyChangedHandler(sender As PropertyBase, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Replaces the whole contents from XML: settings first, then one SpecPricing per child
    ''' "SpecPricing" element. A Nothing navigator leaves everything unchanged.
    ''' </summary>
    Friend Sub Read(aoNavigator As XPathNavigator)
        If aoNavigator Is Nothing Then Return
        PropertiesXmlReader.LoadData(Properties, aoNavigator)

        ' Handlers are detached here because this class unhooks items only in RemoveItem, and the
        ' old items would otherwise keep firing ItemChangedHandler.
        For Each loOldSpec As SpecPricing In Me
            RemoveHandler loOldSpec.PropertyChanged, AddressOf ItemChangedHandler
        Next
        Me.Clear()

        ' Each item is fully read before Add, so InsertItem sorts and caches it with its loaded
        ' values; every Add re-sorts and rebuilds the whole cache.
        For Each loNav As XPathNavigator In aoNavigator.Select("SpecPricing")
            Dim loNewSpec As New SpecPricing
            loNewSpec.Read(loNav)
            Me.Add(loNewSpec)
        Next
    End Sub

    ''' <summary>
    ''' Expects the writer to be positioned inside an open element so the Version attribute can be
    ''' written; Read takes the same element back.
    ''' </summary>
    Friend Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteAttributeString("Version", CStr(1))

        PropertiesXmlWriter.Write(Properties, aoWriter)

        ' Items are written in their current sorted order, each wrapped in a "SpecPricing"
        ' element, which is what Read selects.
        For Each loPrice As SpecPricing In Me
            aoWriter.WriteStartElement("SpecPricing")
            loPrice.Write(aoWriter)
            aoWriter.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' The handler is attached before insertion so later edits to the item re-sort and rebuild;
    ''' Sort must precede UpdateCache because the cache pairs each item with its neighbours by
    ''' position.
    ''' </summary>
    Protected Overrides Sub InsertItem(index As Integer, item As SpecPricing)
        AddHandler item.PropertyChanged, AddressOf ItemChangedHandler
        MyBase.InsertItem(index, item)
        Me.Sort()
        UpdateCache()
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        ' The item is fetched by index before the base removal, since afterwards that index refers
        ' to a different item or none.
        RemoveHandler Me(index).PropertyChanged, AddressOf ItemChangedHandler
        MyBase.RemoveItem(index)
        Me.Sort()
        UpdateCache()
    End Sub

    ''' <summary>
    ''' Any property change on an item can alter its threshold or comparison, so order and cache are
    ''' both rebuilt; the empty property name signals that the whole collection may have changed.
    ''' </summary>
    Private Sub ItemChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Me.Sort()
        UpdateCache()
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(String.Empty))
    End Sub

#Region " PricingCache "
    ''' <summary>
    ''' One band: Threshold1/Comparison1 come from the item itself, Threshold2/Comparison2 from a
    ''' neighbour and form the closing bound, and Rate is non-zero only for linear items.
    ''' </summary>
    Private Class CacheItem
        Friend Property Threshold1 As Single
        Friend Property Comparison1 As eComparison
        Friend Property Threshold2 As Single
        Friend Property Comparison2 As eComparison
        Friend Property BaseAdjustment As Double
        Friend Property Rate As Double

        ''' <summary>
        ''' A value must pass the first bound; the second is only tested when Comparison2 is set to
        ''' something other than NotReported.
        ''' </summary>
        Public Function Contains(afValue As Single) As Boolean
            Dim lbContains As Boolean = ValuePassesThreshold(afValue, Me.Threshold1, Me.Comparison1)

            If lbContains AndAlso Me.Comparison2 <> eComparison.NotReported Then
                lbContains = ValuePassesThreshold(afValue, Me.Threshold2, Me.Comparison2)
            End If

            Return lbContains
        End Function

        ''' <summary>
        ''' With Rate 0 the adjustment is flat; otherwise it grows from BaseAdjustment at
        ''' Threshold1. Example: base 5, rate 0.4, Threshold1 10, value 15 gives 5 + 0.4 * 5 = 7.
        ''' </summary>
        Public Function CalculateAdjustment(afValue As Single) As Double
            If Me.Rate = 0 Then
                Return Me.BaseAdjustment
            Else
                Return Me.BaseAdjustment + (Me.Rate * (afValue - Me.Threshold1))
            End If
        End Function

        ''' <summary>
        ''' A comparison that matches but whose test fails falls out of the Select and returns the
        ''' Boolean default False, as does any comparison not listed.
        ''' </summary>
        Private Shared Function ValuePassesThreshold(afValue As Single, afThreshold As Single, aComparison As eComparison) As Boolean
            Select Case aComparison
                Case eComparison.GreaterThan : If afValue > afThreshold Then Return True
                Case eComparison.GreaterThanEqualTo : If afValue >= afThreshold Then Return True
                Case eComparison.LessThan : If afValue < afThreshold Then Return True
                Case eComparison.LessThanEqualTo : If afValue <= afThreshold Then Return True
                Case Else : Return False
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Rebuilds one CacheItem per item from scratch; an empty collection leaves the cache empty, so
    ''' every price lookup then returns NaN.
    ''' </summary>
    Private Sub UpdateCache()
        CategoryCache.Clear()

        If Me.Count = 0 Then Exit Sub
        ' The first item's threshold unit becomes the unit that the unit-converting
        ' CalculatePriceAdjustment converts into.
        If Me.Item(0).Threshold.NumericInfo.HasUnits Then ThresholdUnit = Me.Item(0).Threshold.NumericInfo.Unit.ID

        Dim loUperItem, loLowerItem As SpecPricing
        Dim loCacheItem As CacheItem

        ' Greater-than items take their closing bound from the next item, less-than items from the
        ' previous one, so the bands depend on the sorted order.
        For liCount As Int32 = 0 To Me.Count - 1
            loCacheItem = New CacheItem
            loUperItem = Me.Item(liCount)

            'Set the base adjustment, comparison and threshold
            loCacheItem.BaseAdjustment = loUperItem.BasePrice.GetValue
            loCacheItem.Comparison1 = loUperItem.Comparison.GetValue
            loCacheItem.Threshold1 = loUperItem.Threshold.GetValue

            'Now check to see if we have a cached rate (only needed if item is linear)
            If loCacheItem.Comparison1 = eComparison.GreaterThan OrElse loCacheItem.Comparison1 = eComparison.GreaterThanEqualTo Then
                'The uper item is using greater-than.  In this case, there will be a second comparison only if
                'the next item is also using greater than.  So, we need to look at the next item,
                'if it exists
                If liCount < Me.Count - 1 Then
                    'it's ok, we have a lower item
                    loLowerItem = Me.Item(liCount + 1)

                    'Now see if the lower item's type
                    Select Case loLowerItem.Comparison.GetValue
                        ' The closing bound is the inverse of the neighbour's comparison so
                        ' adjacent bands don't overlap. Example: this item >= 10, next item > 20
                        ' gives a band 10 <= v <= 20.
                        Case eComparison.GreaterThanEqualTo : loCacheItem.Comparison2 = eComparison.LessThan
                        Case eComparison.GreaterThan : loCacheItem.Comparison2 = eComparison.LessThanEqualTo
                    End Select
                    loCacheItem.Threshold2 = loLowerItem.Threshold.GetValue

                    'And, if neccessary, calculate the rate
                    If loUperItem.IsLinear.GetValue Then
                        ' Slope between this item's base price at its threshold and the
                        ' neighbour's base price at its threshold. Example: bases 5 and 9 at
                        ' thresholds 10 and 20 give (9 - 5) / (20 - 10) = 0.4. Equal thresholds
                        ' divide by zero and give an infinite or NaN rate.
                        loCacheItem.Rate = (loLowerItem.BasePrice.GetValue - loCacheItem.BaseAdjustment) / (loCacheItem.Threshold2 - loCacheItem.Threshold1)
                    End If
                End If
            ElseIf loCacheItem.Comparison1 = eComparison.LessThan OrElse loCacheItem.Comparison1 = eComparison.LessThanEqualTo Then
                ' The first item has no previous item, so a less-than band at index 0 stays open
                ' on its lower side.
                If liCount > 0 Then
                    'Ok, now we have to check the item above this one for threshold 2
                    loLowerItem = Me.Item(liCount - 1)

                    'Now see if the lower item's type
                    Select Case loLowerItem.Comparison.GetValue
                        ' Example: this item < 10, previous item <= 5 gives Comparison2
                        ' GreaterThan and Threshold2 5, a band 5 < v < 10.
                        Case eComparison.LessThan : loCacheItem.Comparison2 = eComparison.GreaterThanEqualTo
                        Case eComparison.LessThanEqualTo : loCacheItem.Comparison2 = eComparison.GreaterThan
                    End Select
                    loCacheItem.Threshold2 = loLowerItem.Threshold.GetValue

                    'And, if neccessary, calculate the rate
                    If loUperItem.IsLinear.GetValue Then
                        ' Example: bases 8 here and 2 on the previous item with thresholds 10 and
                        ' 5 give (2 - 8) / (5 - 10) = 1.2, so a value of 7 yields 8 + 1.2 * (7 -
                        ' 10) = 4.4.
                        loCacheItem.Rate = (loLowerItem.BasePrice.GetValue - loCacheItem.BaseAdjustment) / (loCacheItem.Threshold2 - loCacheItem.Threshold1)
                    End If
                End If
            End If

            ' Dictionary.Add throws on a duplicate key, so two items sharing a Key make the
            ' rebuild fail.
            Me.CategoryCache.Add(loUperItem.Key, loCacheItem)
        Next
    End Sub

    Private ReadOnly Property CategoryCache As New Dictionary(Of String, CacheItem)

    ''' <summary>
    ''' Returns NaN when no cached band contains the value, otherwise the adjustment of the band
    ''' Categorize found.
    ''' </summary>
    Public Function CalculatePriceAdjustment(afValue As Single) As Double
        Dim loThreshold As SpecPricing = Categorize(afValue)

        If loThreshold Is Nothing Then Return Double.NaN

        Return CategoryCache.Item(loThreshold.Key).CalculateAdjustment(afValue)
    End Function

    ''' <summary>
    ''' The value is assumed to be in aiUnit and is converted to ThresholdUnit before lookup; a
    ''' failed conversion returns NaN.
    ''' </summary>
    Friend Function CalculatePriceAdjustment(afValue As Single, aiUnit As eUnit) As Double
        If aiUnit = ThresholdUnit Then Return Me.CalculatePriceAdjustment(afValue)

        Dim lfValue As Single
        If UnitConversion.ConvertScalar(afValue, lfValue, aiUnit, Me.ThresholdUnit) Then
            Return CalculatePriceAdjustment(lfValue)
        End If

        Return Double.NaN
    End Function

    ''' <summary>
    ''' Returns the item of the first cache entry whose band contains the value, in the dictionary's
    ''' enumeration order, or Nothing.
    ''' </summary>
    Private Function Categorize(afValue As Single) As SpecPricing
        For Each loEntry In CategoryCache
            If loEntry.Value.Contains(afValue) Then Return ItemByKey(loEntry.Key)
        Next

        Return Nothing
    End Function

    Public Property ThresholdUnit As eUnit
        Get
            Return _ThresholdUnit
        End Get
        Private Set(value As eUnit)
            _ThresholdUnit = value
        End Set
    End Property
    Private _ThresholdUnit As eUnit

#End Region

    ''' <summary>
    ''' The new item is not added to the collection; its threshold is only given the collection's
    ''' unit when one is known.
    ''' </summary>
    Public Function CreateNew() As SpecPricing
        Dim loNewItem As New SpecPricing
        If Me.ThresholdUnit <> eUnit.NONE Then loNewItem.Threshold.SetUnit(Me.ThresholdUnit, False)
        Return loNewItem
    End Function

    Private Enum eProperty
        None
        IsEnabled
    End Enum

End Class

''' <summary>
''' Base for spec targets: subclasses add their property objects to Properties in their
''' constructors, and every change to them is raised as this object's PropertyChanged.
''' </summary>
Public MustInherit Class SpecTarget
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public MustOverride ReadOnly Property IsActive As Boolean

    Public MustOverride Function CreateSummary() As String

    Protected ReadOnly Property Properties As PropertyCollection

    Private Sub OnPropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Protected Sub New()
        _Properties = New PropertyCollection

        AddHandler Me.Properties.PropertyChanged, AddressOf PropertyChangedHandler
    End Sub

    Private Sub PropertyChangedHandler(sender As PropertyBase, e As ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Data written with Version 1 leaves the properties at their defaults. SelectSingleNode
    ''' returns Nothing when the attribute is absent, so a node without Version fails with an
    ''' exception here.
    ''' </summary>
    Friend Overridable Sub Read(aoNavigator As XPathNavigator)
        If aoNavigator.SelectSingleNode("@Version").ValueAsInt > 1 Then
            PropertiesXmlReader.LoadData(Properties, aoNavigator)
        End If
    End Sub

    ''' <summary>
    ''' Writes Version 2, so data written by this class always passes the version check in Read.
    ''' </summary>
    Friend Overridable Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteAttributeString("Version", CStr(2))

        PropertiesXmlWriter.Write(Properties, aoWriter)
    End Sub

End Class

''' <summary>
''' A percentage range target that also stores a pass count, enabled when created.
''' </summary>
Public Class SpecTargetCompactor
    Inherits SpecTargetRangePercent

    Public ReadOnly Property PassCount As Int32
        Get
            Return InternalPassCount.GetValue
        End Get
    End Property

    Private ReadOnly Property InternalPassCount As TGInt32

    ''' <summary>
    ''' The implicit base constructor has already registered the range and percentage properties
    ''' before PassCount is added.
    ''' </summary>
    Friend Sub New(aiPassCount As Int32)
        _InternalPassCount = New TGInt32(100, NameOf(PassCount))
        Properties.Add(InternalPassCount)
        InternalPassCount.SetValue(aiPassCount)

        IsEnabled.SetValue(True)
    End Sub

End Class

''' <summary>
''' A target with optional lower and upper bounds, each a comparison plus a value, either of which
''' can be switched off with NotReported.
''' </summary>
Public Class SpecTargetRange
    Inherits SpecTarget

    Public ReadOnly Property MaxComparison As Comparison

    Public ReadOnly Property MaxValue As TGSingle

    Public ReadOnly Property MinComparison As Comparison

    Public ReadOnly Property MinValue As TGSingle

    Public ReadOnly Property IsEnabled As TGBoolean

    ''' <summary>
    ''' Active only when enabled and at least one of the two bounds is in use.
    ''' </summary>
    Public Overrides ReadOnly Property IsActive As Boolean
        Get
            Return Me.IsEnabled.GetValue AndAlso (Me.MinComparison.GetValue <> eComparison.NotReported OrElse Me.MaxComparison.GetValue <> eComparison.NotReported)
        End Get
    End Property

    Friend Sub New()
        MyBase.New()

        _MaxValue = New TGSingle(eProperty.MaxValue, NameOf(Me.MaxValue))
        Me.Properties.Add(Me.MaxValue)

        _MinValue = New TGSingle(eProperty.MinValue, NameOf(Me.MinValue))
        Me.Properties.Add(Me.MinValue)

        _MaxComparison = New Comparison(eProperty.MaxComparison, NameOf(Me.MaxComparison))
        Me.Properties.Add(Me.MaxComparison)

        _MinComparison = New Comparison(eProperty.MinComparison, NameOf(Me.MinComparison))
        Me.Properties.Add(Me.MinComparison)

        _IsEnabled = New TGBoolean(eProperty.IsEnabled, NameOf(IsEnabled))
        Properties.Add(IsEnabled)
    End Sub

    ''' <summary>
    ''' Returns an empty string when inactive; otherwise it builds "min and max", or just the one
    ''' bound in use, each with its unit abbreviation when the value has units, and inserts that
    ''' text into Strings.QualityControlSummary.
    ''' </summary>
    Public Overrides Function CreateSummary() As String
        Dim lsSummary As String = String.Empty

        If Me.IsActive Then
            Dim loBuilder As New Text.StringBuilder

            If (Me.MinComparison.GetValue <> eComparison.NotReported) AndAlso (Me.MaxComparison.GetValue <> eComparison.NotReported) Then

                'We have both.  Add the minimum first
                loBuilder.Append(Me.MinComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MinValue.ToString)
                If Me.MinValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

                'Now add the and clause.
                loBuilder.Append(" " + Strings.HelperAnd + " ")

                'Finally, the max
                loBuilder.Append(Me.MaxComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MaxValue.ToString)
                If Me.MaxValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

            ElseIf Me.MinComparison.GetValue <> eComparison.NotReported Then
                'Just use the min
                loBuilder.Append(Me.MinComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MinValue.ToString)
                If Me.MinValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

            ElseIf Me.MaxComparison.GetValue <> eComparison.NotReported Then
                'Just use the max
                loBuilder.Append(Me.MaxComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MaxValue.ToString)
                If Me.MaxValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If
            End If

            lsSummary = String.Format(System.Globalization.CultureInfo.CurrentCulture,
                                      Strings.QualityControlSummary,
                                      loBuilder.ToString)
        End If

        Return lsSummary
    End Function

    ''' <summary>
    ''' Gives both bound values the same unit; TargetPercentage is left unchanged.
    ''' </summary>
    Friend Overridable Sub SetUnitSystem(aiUnit As eUnit)
        Me.MinValue.SetUnit(aiUnit, False)
        Me.MaxValue.SetUnit(aiUnit, False)
    End Sub

    ''' <summary>
    ''' IDs handed to the property objects in the constructor.
    ''' </summary>
    Private Enum eProperty
        None
        MinComparison
        MaxComparison
        MinValue = 8
        MaxValue
        IsEnabled = 30
    End Enum

End Class

''' <summary>
''' Range target that adds a target percentage; it is enabled by default, unlike the plain range.
''' </summary>
Public Class SpecTargetRangePercent
    Inherits SpecTargetRange

    Public ReadOnly Property TargetPercentage As TGSingle

    Friend Sub New()
        MyBase.New()

        _TargetPercentage = New TGSingle(eProperty.TargetPercentage, NameOf(Me.TargetPercentage))
        Me.Properties.Add(Me.TargetPercentage)

        IsEnabled.SetValue(True)
    End Sub

    ''' <summary>
    ''' Builds the same bound text as the base class but formats it into Strings.CumulativeSummary,
    ''' with the target percentage as the first argument and the bound text second.
    ''' </summary>
    Public Overrides Function CreateSummary() As String
        Dim lsSummary As String = String.Empty

        If Me.IsActive Then
            Dim loBuilder As New Text.StringBuilder

            If (Me.MinComparison.GetValue <> eComparison.NotReported) AndAlso (Me.MaxComparison.GetValue <> eComparison.NotReported) Then

                'We have both.  Add the minimum first
                loBuilder.Append(Me.MinComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MinValue.ToString)
                If Me.MinValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

                'Now add the and clause.
                loBuilder.Append(" " + Strings.HelperAnd + " ")

                'Finally, the max
                loBuilder.Append(Me.MaxComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MaxValue.ToString)
                If Me.MaxValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

            ElseIf Me.MinComparison.GetValue <> eComparison.NotReported Then
                'Just use the min
                loBuilder.Append(Me.MinComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MinValue.ToString)
                If Me.MinValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If

            ElseIf Me.MaxComparison.GetValue <> eComparison.NotReported Then
                'Just use the max
                loBuilder.Append(Me.MaxComparison.ToString)
                loBuilder.Append(" "c)
                loBuilder.Append(Me.MaxValue.ToString)
                If Me.MaxValue.NumericInfo.HasUnits Then
                    loBuilder.Append(" "c)
                    loBuilder.Append(Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                End If
            End If

            lsSummary = String.Format(System.Globalization.CultureInfo.CurrentCulture,
                                      Strings.CumulativeSummary,
                                      Me.TargetPercentage.ToString,
                                      loBuilder.ToString)
        End If

        Return lsSummary
    End Function

    ''' <summary>
    ''' TargetPercentage gets 3, which no other ID in these classes uses (1, 2, 8, 9, 30, and 100
    ''' for PassCount).
    ''' </summary>
    Private Enum eProperty
        None
        MinComparison
        MaxComparison
        TargetPercentage
        MinValue = 8
        MaxValue
    End Enum

End Class
