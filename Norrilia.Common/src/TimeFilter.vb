' TimeFilter keeps its settings in a keyed property bag and narrows a list of matched row indexes
' by comparing each row's timestamp ticks against one calendar day or a min/max range. Depending
' on Source, it keeps those rows (inclusion) or drops them (exclusion). Read loads the bag from
' XML and converts version-1 files by deriving Source from the Use flags. It then trims the bounds
' to whole minutes and validates. Write always emits version 2, so that conversion only ever runs
' on older files. Matches and ToString read the same properties that Filter acts on.
Option Infer Off

Imports VVCS = Norrilia.Common.CoreEnumerations
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema


''' <summary>
''' Represents a filter on local machine time.
''' </summary>
Public NotInheritable Class TimeFilter
    Inherits FilterBase

#Region "Constants"

    ''' <summary>
    ''' These values are the keys for the property bag; the constructor registers every member
    ''' except None, and in a different order, so the numeric order here carries no meaning.
    ''' </summary>
    Private Enum eProperty
        None = 0
        UseMinValue
        UseMaxValue
        SpecificValue
        MinValue
        MaxValue
        UseSpecificValue
        Source
        Name
        Variable
    End Enum

#End Region

#Region "Properties"

    Public ReadOnly Property UseMinValue As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(TimeFilter.eProperty.UseMinValue)
        End Get
    End Property

    Public ReadOnly Property UseMaxValue As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(TimeFilter.eProperty.UseMaxValue)
        End Get
    End Property

    Public ReadOnly Property SpecificValue As TGDateTime
        Get
            Return Me.Properties.ItemAsDateTime(TimeFilter.eProperty.SpecificValue)
        End Get
    End Property

    Public ReadOnly Property MinValue As TGDateTime
        Get
            Return Me.Properties.ItemAsDateTime(TimeFilter.eProperty.MinValue)
        End Get
    End Property

    Public ReadOnly Property MaxValue As TGDateTime
        Get
            Return Me.Properties.ItemAsDateTime(TimeFilter.eProperty.MaxValue)
        End Get
    End Property

    Public ReadOnly Property Source As TimeFilterSource
        Get
            Return Me.Properties.Item(eProperty.Source)
        End Get
    End Property

    Public Overrides ReadOnly Property Variable As FilterVariable
        Get
            Return Me.Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
        End Get
    End Property

    Public Overrides ReadOnly Property IsApplicable As TGBoolean
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Any Source other than None counts as configured, even a range with neither bound enabled.
    ''' </summary>
    Public Overrides ReadOnly Property IsConfigured As Boolean
        Get
            Return Me.Source.GetValue <> eTimeFilterSource.None
        End Get
    End Property

    Public Overrides ReadOnly Property IsSelected As TGBoolean
      Get
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property Name() As TGString
        Get
            Return Me.Properties.ItemAsString(TimeFilter.eProperty.Name)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Every property must be registered before the Name and Variable accessors are used, because
    ''' those accessors look the values up by key.
    ''' </summary>
    Public Sub New()
        Me.Properties.Add(eProperty.UseSpecificValue, "UseSpecificValue", eDataType.edtBoolean)
        Me.Properties.Add(eProperty.UseMinValue, "UseMinValue", eDataType.edtBoolean)
        Me.Properties.Add(eProperty.UseMaxValue, "UseMaxValue", eDataType.edtBoolean)
        Me.Properties.Add(eProperty.SpecificValue, "SpecificValue", eDataType.edtDateTime)
        Me.Properties.Add(eProperty.MinValue, "MinValue", eDataType.edtDateTime)
        Me.Properties.Add(eProperty.MaxValue, "MaxValue", eDataType.edtDateTime)
        Me.Properties.Add(eProperty.Name, "Name", eDataType.edtString)
        Me.Properties.Add(New TimeFilterSource(eProperty.Source, "Source"))
        Me.Properties.Add(New FilterVariable(eProperty.Variable, "Variable"))

        ' Notifications are off while the defaults are assigned, so building a filter raises no
        ' change events.
        Me.Properties.AllowNotifications = False

        Me.Name.SetValue(Languages.Strings.NewTimeFilter)
        Me.Variable.SetValue(eFilterVariable.Time)

        Me.Properties.AllowNotifications = True
    End Sub

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' A fresh TimeFilter is created so the constructor's registered properties exist before CopyTo
    ''' fills them; abUseNewKeys is passed through unchanged.
    ''' </summary>
    Friend Overrides Function Copy(ByVal abUseNewKeys As Boolean) As FilterBase
        Dim loFilter As New TimeFilter
        Me.CopyTo(loFilter, abUseNewKeys)
        Return loFilter
    End Function

    Friend Overrides Sub Read(ByVal aoXML As System.Xml.XPath.XPathNavigator, ByVal abCreateNewKey As Boolean)
        ' When abCreateNewKey is False, the element must carry a Key attribute, because its Value
        ' is read directly.
        If abCreateNewKey Then
            Me.Key = Readers.ReaderUtils.CreateKey
        Else
            Me.Key = aoXML.SelectSingleNode("@Key").Value
        End If

        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)
        ' Events stay off through the conversion, trimming and validation below, so those
        ' adjustments are not reported as user edits.
        Me.AllowEvents = False

        ' The element must carry a Version attribute. Version 1 had no Source, so it is inferred:
        ' if either Use flag is set, Source becomes Range; otherwise it becomes SpecificDate.
        If aoXML.SelectSingleNode("@Version").Value = "1" Then ' Fix-up for version change.
            If Me.UseMaxValue.GetValue OrElse Me.UseMinValue.GetValue Then
                Me.Source.SetValue(eTimeFilterSource.Range)
            Else
                Me.Source.SetValue(eTimeFilterSource.SpecificDate)
            End If
        End If

        ' Drops seconds and milliseconds from MinValue. For example, 10:15:42.500 gives
        ' 42*1000+500 = 42500 ms, which yields 10:15:00.000.
        Dim ldteUserDate As Date = Me.MinValue.GetValue
        Dim liMilliseconds As Integer = ldteUserDate.Second * 1000 + ldteUserDate.Millisecond
        If liMilliseconds <> 0 Then
            ldteUserDate = ldteUserDate.AddMilliseconds(0 - liMilliseconds)
            Me.MinValue.SetValue(ldteUserDate)
        End If

        ' MaxValue is trimmed and then moved up one minute. For example, 10:15:42.500 becomes
        ' 10:16:00, and because the upper bound is exclusive, rows through 10:15:59.999 still
        ' pass.
        ldteUserDate = Me.MaxValue.GetValue
        liMilliseconds = ldteUserDate.Second * 1000 + ldteUserDate.Millisecond
        If liMilliseconds <> 0 Then
            ' Increment by on minute so the correct row is included in the filter. If we 
            ' leave it at the second it was a file with bad settings we don't really care
            ' about the the second row that is before the user expects.
            ldteUserDate = ldteUserDate.AddMilliseconds(0 - liMilliseconds).AddMinutes(1)
            Me.MaxValue.SetValue(ldteUserDate)
        End If

        ' Validation runs after trimming so IsValid reflects the adjusted bounds.
        Me.Validate()
        Me.AllowEvents = True
    End Sub

    Friend Overrides Sub Write(ByVal aoWriter As System.Xml.XmlWriter)
        aoWriter.WriteStartElement("TimeFilter")

        ' Writing version 2 keeps Read from redoing the version-1 Source inference when the file
        ' is reloaded.
        aoWriter.WriteAttributeString("Version", "2")
        aoWriter.WriteAttributeString("Key", Me.Key)

        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)

        aoWriter.WriteEndElement()
    End Sub

    Friend Overrides Function Filter(ByVal aoView As MachineDataView, ByVal aoMatchedIndexes As FixedList(Of Integer), ByVal aoFilterInputs As FilterInputs) As Boolean
        ' Filter always returns True; its effect is entirely the in-place change to
        ' aoMatchedIndexes.
        If Me.Source.GetValue = eTimeFilterSource.None Then
            ' Nothing to do.
            Return True
        End If

        ' A range source with neither bound enabled empties the matched list, for both Range and
        ' ExcludeRange.
        If (Me.Source.GetValue = eTimeFilterSource.ExcludeRange OrElse Me.Source.GetValue = eTimeFilterSource.Range) _
          AndAlso Not Me.UseMinValue.GetValue AndAlso Not Me.UseMaxValue.GetValue Then
            aoMatchedIndexes.Truncate(0)
            Return True
        End If

        ' The matched indexes are row positions into this ticks array, one entry per row of the
        ' view.
        Dim laiTimestamps() As Long = aoView.GetDataDateTimeTicks
        ' ExcludeDate and ExcludeRange drop rows; Range and SpecificDate keep only matching rows.
        If Me.Source.GetValue = eTimeFilterSource.ExcludeDate OrElse Me.Source.GetValue = eTimeFilterSource.ExcludeRange Then
            FilterExclusion(laiTimestamps, aoMatchedIndexes)
        Else
            FilterInclusion(laiTimestamps, aoMatchedIndexes)
        End If

        Return True
    End Function

    Private Sub FilterExclusion(ByVal aiTimestamps() As Long, ByVal aoMatchedIndexes As FixedList(Of Integer))
        ' The segment is taken before Truncate(0) so the loop still walks the previous matches.
        ' Each read adds at most one index, so the rebuilt list never exceeds the old count, and
        ' the original order is kept.
        Dim lsegCurrentMatchedIndexes As ArraySegment(Of Integer) = aoMatchedIndexes.AsSegment

        ' Just truncate the matched indexes list and we'll rebuilt it accorting to matched filter criteria.
        aoMatchedIndexes.Truncate(0)

        Dim lldteMin As Long
        Dim lldteMax As Long

        ' The excluded window is the whole calendar day, from midnight up to but not including the
        ' next midnight. For example, SpecificValue 2nd 14:30 excludes 2nd 00:00 through 2nd
        ' 23:59:59.9999999, and a row at 3rd 00:00 is kept.
        If Me.Source.GetValue = eTimeFilterSource.ExcludeDate Then
            lldteMin = Me.SpecificValue.GetValue.Date.Ticks
            lldteMax = Me.SpecificValue.GetValue.Date.AddDays(1).Ticks
            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) < lldteMin OrElse aiTimestamps(liRowIndex) >= lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
            ' The window [Min, Max) is removed, and rows exactly at Max survive.
            lldteMin = Me.MinValue.GetValue.Ticks
            lldteMax = Me.MaxValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) < lldteMin OrElse aiTimestamps(liRowIndex) >= lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Me.UseMinValue.GetValue AndAlso Not Me.UseMaxValue.GetValue Then
            ' With only a lower bound, rows at or after Min are dropped.
            lldteMin = Me.MinValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) < lldteMin Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Not Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
            ' With only an upper bound, rows before Max are dropped.
            lldteMax = Me.MaxValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) >= lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        End If

    End Sub

    Private Sub FilterInclusion(ByVal aiTimestamps() As Long, ByVal aoMatchedIndexes As FixedList(Of Integer))
        Dim lsegCurrentMatchedIndexes As ArraySegment(Of Integer) = aoMatchedIndexes.AsSegment

        ' Just truncate the matched indexes list and we'll rebuilt it accorting to matched filter criteria.
        aoMatchedIndexes.Truncate(0)

        Dim lldteMin As Long
        Dim lldteMax As Long

        ' Keeps rows from the day's midnight up to, but not including, the next midnight, whatever
        ' the time part of SpecificValue.
        If Me.Source.GetValue = eTimeFilterSource.SpecificDate Then
            lldteMin = Me.SpecificValue.GetValue.Date.Ticks
            lldteMax = Me.SpecificValue.GetValue.Date.AddDays(1).Ticks
            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) >= lldteMin AndAlso aiTimestamps(liRowIndex) < lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
            ' Keeps rows in [Min, Max). If Min is not below Max, nothing is kept; Validate flags
            ' that case as invalid for Range.
            lldteMin = Me.MinValue.GetValue.Ticks
            lldteMax = Me.MaxValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) >= lldteMin AndAlso aiTimestamps(liRowIndex) < lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Me.UseMinValue.GetValue AndAlso Not Me.UseMaxValue.GetValue Then
            ' With only a lower bound, rows at or after Min are kept.
            lldteMin = Me.MinValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) >= lldteMin Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next

        ElseIf Not Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
            ' With only an upper bound, rows strictly before Max are kept.
            lldteMax = Me.MaxValue.GetValue.Ticks

            For Each liRowIndex As Integer In lsegCurrentMatchedIndexes
                If aiTimestamps(liRowIndex) < lldteMax Then
                    aoMatchedIndexes.UnsafeAdd(liRowIndex)
                End If
            Next


        End If

    End Sub

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Returns a string representation of the current object.
  ''' </summary>
  ''' <returns>A string representation of the current object.</returns>
  Public Overrides Function ToString() As String
    ' Date sources show only the date part, while range sources delegate to RangeValuesToString
    ' for the bound text.
    Select Case Me.Source.GetValue
      Case eTimeFilterSource.ExcludeDate
        Return String.Format("{0} - Exclude", Me.SpecificValue.ToString("MMM dd, yyyy"))
      Case eTimeFilterSource.ExcludeRange
        Return String.Format("{0} - Exclude", RangeValuesToString)
      Case eTimeFilterSource.None
        Return "Time filter (unused)"
      Case eTimeFilterSource.Range
        Return String.Format("{0} - Include", RangeValuesToString)
      Case eTimeFilterSource.SpecificDate
        Return String.Format("{0} - Include", Me.SpecificValue.ToString("MMM dd, yyyy"))
      Case Else
        Return ""
    End Select
  End Function

    ''' <summary>
    ''' The bound format comes from Utils.CreateDateTimeFormatString. When neither bound is enabled,
    ''' the text depends only on Source.
    ''' </summary>
    Private Function RangeValuesToString() As String
      Dim lsFormat As String = Utils.CreateDateTimeFormatString()
      If Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
        Return $"{Me.MinValue.ToString(lsFormat)} {Languages.Strings.TimeFilterTo} {Me.MaxValue.ToString(lsFormat)}"
      ElseIf Me.UseMinValue.GetValue Then
        Return $"{Languages.Strings.TimeFilterMin} {Me.MinValue.ToString(lsFormat)}"
      ElseIf Me.UseMaxValue.GetValue Then
        Return $"{Languages.Strings.TimeFilterMax} {Me.MaxValue.ToString(lsFormat)}"
      ElseIf Me.Source.GetValue = eTimeFilterSource.ExcludeRange Then
        Return "All"
      ElseIf Me.Source.GetValue = eTimeFilterSource.Range Then
        Return "None"
      Else
        Return ""
      End If
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Two filters match when they are both TimeFilters and their Source matches. For ranges, a
    ''' bound is compared only when both filters enable it, so differing values of a disabled bound
    ''' still match. For dates, only SpecificValue is compared. Name and Variable are never
    ''' compared.
    ''' </summary>
    Friend Overrides Function Matches(ByVal aoComparison As FilterBase) As Boolean
        Dim loTime As TimeFilter = TryCast(aoComparison, TimeFilter)
        If loTime Is Nothing Then Return False

        If Not Me.Source.ValueMatches(loTime.Source) Then Return False
        Select Case Me.Source.GetValue
            Case eTimeFilterSource.None
                Return True

            Case eTimeFilterSource.Range, eTimeFilterSource.ExcludeRange
                If Not Me.UseMinValue.ValueMatches(loTime.UseMinValue) Then Return False

                If Me.UseMinValue.GetValue Then
                    If Not Me.MinValue.ValueMatches(loTime.MinValue) Then Return False
                End If

                If Not Me.UseMaxValue.ValueMatches(loTime.UseMaxValue) Then Return False

                If Me.UseMaxValue.GetValue Then
                    If Not Me.MaxValue.ValueMatches(loTime.MaxValue) Then Return False
                End If

            Case eTimeFilterSource.SpecificDate, eTimeFilterSource.ExcludeDate
                If Not Me.SpecificValue.ValueMatches(loTime.SpecificValue) Then Return False

        End Select

        Return True
    End Function

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Only Range is checked, and it requires MinValue strictly below MaxValue whatever the Use
    ''' flags say; equal bounds make it invalid. Every other source, including ExcludeRange, is
    ''' always valid.
    ''' </summary>
    Protected Overrides Sub Validate()
        If Me.Source.GetValue = eTimeFilterSource.Range Then
            If Me.MinValue.GetValue < Me.MaxValue.GetValue Then
                Me.IsValid = True
            Else
                Me.IsValid = False
            End If
        Else
            Me.IsValid = True
        End If
    End Sub

#End Region

End Class
