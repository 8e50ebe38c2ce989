' Reviews a machine's filter groups against stored per-group settings and records the problems it
' finds as one result per group. Settings live in a private property collection and are read
' through typed accessors, while Groups and Results hold the per-group state. Review matches each
' settings group by name to a project filter group in a fixed folder, builds a combined group from
' it and passes it to CheckGroup. CheckGroup finds or creates that group's result and fills it
' through the check methods below. Read restores properties, spatial reference and groups from
' XML, while Write also emits Results, which Review rebuilds.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports LORDATIX
Imports LORDATIX.Geometry
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports LORDATIX.Properties.PropertiesXmlReader
Imports LORDATIX.Properties.PropertiesXmlWriter
Imports LORDATIX.Utility
Imports Norrilia.Readers
Imports Norrilia.Readers.ReaderUtils
Imports Norrilia.Languages

Public NotInheritable Class FilterReview
#Region " Enumerations "
  ''' <summary>
  ''' Keys that identify each setting in the private property collection; New registers every key
  ''' and each typed accessor looks its setting up by key.
  ''' </summary>
  Private Enum eProperty
    UseStations = 1
    UseCoordinates = 2
    MaxLocationDifference = 3
    FilterDefaultsKey = 4
  End Enum
#End Region

#Region ""
  ''' <summary>
  ''' Registers the four settings, then sets defaults: stations are used, coordinates are not turned
  ''' on, and the allowed location difference is 1 in meters.
  ''' </summary>
  Public Sub New()
    ' Properties
    Properties.Add(eProperty.FilterDefaultsKey, "FilterDefaultsKey", eDataType.String)
    Properties.Add(eProperty.MaxLocationDifference, "MaxLocationDifference", eDataType.Single)
    Properties.Add(eProperty.UseCoordinates, "UseCoordinates", eDataType.Boolean)
    Properties.Add(eProperty.UseStations, "UseStations", eDataType.Boolean)

    ' Set some smart defaults
    UseStations.SetValue(True)
    MaxLocationDifference.SetUnit(eUnit.Meter, False)
    MaxLocationDifference.SetValue(1)
  End Sub
#End Region

#Region " Properties "
  ''' <summary>
  ''' Backing store for all settings, which Read loads and Write saves as one block, so a new
  ''' setting needs a key, a Properties.Add call in New and an accessor.
  ''' </summary>
  Private _Properties As New PropertyCollection
  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return Me._Properties
    End Get
  End Property

  Public ReadOnly Property UseStations As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.UseStations)
    End Get
  End Property

  Public ReadOnly Property UseCoordinates As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.UseCoordinates)
    End Get
  End Property

  Public ReadOnly Property MaxLocationDifference As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.MaxLocationDifference)
    End Get
  End Property

  Public ReadOnly Property FilterDefaultsKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.FilterDefaultsKey)
    End Get
  End Property
#End Region

#Region " Groups "
  ''' <summary>
  ''' Keyed by each group's Key as read from XML; Read adds with Dictionary.Add, so a duplicate key
  ''' throws ArgumentException.
  ''' </summary>
  Private ReadOnly _Groups As New Dictionary(Of String, FilterReviewGroup)
  Public ReadOnly Property Groups As Dictionary(Of String, FilterReviewGroup)
    Get
      Return Me._Groups
    End Get
  End Property
#End Region

#Region " SpatialReference "
  Public Property SpatialReference As SpatialReferenceSystem
#End Region

#Region " Results "
  ''' <summary>
  ''' Only this class adds to or removes from this list; it must be declared before _Results because
  ''' field initializers run in declaration order and the wrapper below reads it.
  ''' </summary>
  Private ReadOnly _InternalResults As New Collection(Of FilterReviewResult)
  Private ReadOnly Property InternalResults As Collection(Of FilterReviewResult)
    Get
      Return Me._InternalResults
    End Get
  End Property

  ''' <summary>
  ''' A read-only view over the same list, so callers see every added or removed result without
  ''' being able to change the list.
  ''' </summary>
  Private ReadOnly _Results As New ReadOnlyCollection(Of FilterReviewResult)(InternalResults)
  Public ReadOnly Property Results As ReadOnlyCollection(Of FilterReviewResult)
    Get
      Return Me._Results
    End Get
  End Property
#End Region

#Region " ReadWrite "
  ''' <summary>
  ''' A Nothing navigator is ignored, but a present navigator is expected to have a Groups child
  ''' element. Results are not read here; the next Review creates them again.
  ''' </summary>
  Friend Sub Read(aoNavigator As XPath.XPathNavigator)
    If aoNavigator Is Nothing Then Return

    LoadData(Properties, aoNavigator.SelectSingleNode("Properties"))
    ReadSRS(aoNavigator, "SpatialReference", Me.SpatialReference)

    For Each loItemNav As XPath.XPathNavigator In aoNavigator.SelectSingleNode("Groups").SelectChildren(XPath.XPathNodeType.Element)
      Dim loItem As New FilterReviewGroup
      loItem.Read(loItemNav)
      Groups.Add(loItem.Key, loItem)
    Next
  End Sub

  ''' <summary>
  ''' Writes spatial reference, properties, groups and results, in that order, inside a FilterReview
  ''' element marked Version 1.
  ''' </summary>
  Friend Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("FilterReview")
    aoWriter.WriteAttributeString("Version", "1")

    WriteSRS(aoWriter, "SpatialReference", Me.SpatialReference)

    aoWriter.WriteStartElement("Properties")
    PropertiesXmlWriter.Write(Properties, aoWriter)
    aoWriter.WriteEndElement()

    aoWriter.WriteStartElement("Groups")
    For Each ltItem In Me.Groups.Values
      ltItem.Write(aoWriter)
    Next
    aoWriter.WriteEndElement()

    aoWriter.WriteStartElement("Results")
    For Each ltItem In Me.Results
      ltItem.Write(aoWriter)
    Next
    aoWriter.WriteEndElement()

    ' End FilterReview
    aoWriter.WriteEndElement()
  End Sub
#End Region

#Region " Review "
  ''' <summary>
  ''' Looks up the defaults named by FilterDefaultsKey; when the key is absent TryGetValue leaves
  ''' Nothing, and the overload then skips every defaults check.
  ''' </summary>
  Public Sub Review(aoProjectFilters As FilterLibrary, aoMachine As MachineProject)
    Dim lFilterDefaults As FilterDefaults = Nothing
    Workspace.Options.FilterDefaults.TryGetValue(FilterDefaultsKey.GetValue, lFilterDefaults)
    Review(aoProjectFilters, aoMachine, lFilterDefaults)
  End Sub

  Public Sub Review(aoProjectFilters As FilterLibrary, aoMachine As MachineProject, aFilterDefaults As FilterDefaults)
    Dim loCombinedGroup As CombinedFilterGroup = Nothing

    ' Only project groups whose FolderID equals this fixed folder ID can be matched to a review
    ' group.
    Dim loProjectGroupsForMachine As FilterGroup() = aoProjectFilters.Groups.Where(Function(item) item.FolderID.GetValue = "3363BC5ED724437287C205E58D10A277").ToArray

    ' Enumerable.Reverse buffers the results before yielding, so removing from InternalResults
    ' inside this loop does not break the enumeration.
    For Each loResult In Results.Reverse
      ' Eliminate results for Groups that have been removed from the Surface
      If Not Groups.Values.Any(Function(item) String.Equals(item.GroupName.GetValue, loResult.FilterGroupName.GetValue, StringComparison.OrdinalIgnoreCase)) Then
        InternalResults.Remove(loResult)

        ' Create new results for Groups that were added to the Surface
        '   Note: Since the Reviewer creates Groups with the correct name to begin with, this can't happen.
      End If
    Next

    ' Actually run the checks on each Group.
    For Each lGroup In Groups.Values
      Dim lProjectGroup As FilterGroup
      ' Names match ignoring case; SingleOrDefault throws if two groups in the folder share a
      ' name.
      lProjectGroup = loProjectGroupsForMachine.SingleOrDefault(Function(item) String.Equals(item.Name, lGroup.GroupName.GetValue, StringComparison.OrdinalIgnoreCase))
      If lProjectGroup IsNot Nothing Then
        ' With no matching project group, Nothing goes to CheckGroup, which records GroupMissing
        ' for it.
        loCombinedGroup = aoProjectFilters.CreateCombinedGroup(aoMachine, lProjectGroup)
      Else
        loCombinedGroup = Nothing
      End If

      CheckGroup(lGroup, loCombinedGroup, aoMachine, aFilterDefaults)
    Next
  End Sub

  ''' <summary>
  ''' Takes the name from the settings, else from the combined group, else the empty string. It
  ''' reuses the result with that name (ignoring case) after clearing its issues, then adds issues
  ''' from the general checks, the location checks and two passes against the defaults.
  ''' </summary>
  Private Sub CheckGroup(aoSettings As FilterReviewGroup, aoGroup As CombinedFilterGroup, aoMachine As MachineProject, aoDefaults As FilterDefaults)
    Dim lsName As String

    If aoSettings IsNot Nothing Then
      lsName = aoSettings.GroupName.GetValue
    ElseIf aoGroup IsNot Nothing Then
      lsName = aoGroup.Name
    Else
      lsName = ""
    End If

    ' Get the FilterReviewResult for this group.
    Dim loResult As FilterReviewResult = Me.Results.SingleOrDefault(Function(item) String.Equals(item.FilterGroupName.GetValue, lsName, StringComparison.OrdinalIgnoreCase))
    ' A new result takes the machine's current units before it is named and added, so its values
    ' use the same units as a reused one.
    If loResult Is Nothing Then
      loResult = New FilterReviewResult
      loResult.UpdateUnits(aoMachine.CurrentUnits)
      loResult.FilterGroupName.SetValue(lsName)
      InternalResults.Add(loResult)
    Else
      loResult.ClearIssues()
    End If

    CheckFiltersOther(aoGroup, aoMachine.LookupTables, loResult)
    CheckLocationFilters(aoSettings, aoGroup, loResult.BoundaryResult)

    If aoDefaults IsNot Nothing Then
      ' Defaults for no category are checked first, then those for the machine's category, so a
      ' variable present in both can raise DefaultNotUsed twice.
      CheckFiltersMatchDefaults(aoGroup, aoDefaults.Filters(eMachineCategory.None), loResult)
      CheckFiltersMatchDefaults(aoGroup, aoDefaults.Filters(aoMachine.Category), loResult)
    End If
  End Sub

  ''' <summary>
  ''' Compares every applicable item of the group's data filter, then of the operation filter named
  ''' like the group, with the default for the same variable; nothing is checked when the group is
  ''' Nothing.
  ''' </summary>
  Private Shared Sub CheckFiltersMatchDefaults(aoGroup As CombinedFilterGroup, aoDefaults As FilterCollection, aoResult As FilterReviewResult)
    If aoGroup IsNot Nothing Then
      For Each loItem In aoGroup.DataFilter.ApplicableItems
        Dim loDefault As FilterBase = aoDefaults.Find(loItem.Variable.GetValue)
        CheckFiltersMatch(loItem, loDefault, aoResult)
      Next
      Dim loOperation As CombinedOperationFilter = aoGroup.OperationFilters.SingleOrDefault(Function(item) item.Name.GetValue = aoGroup.Name)
      If loOperation IsNot Nothing Then
        For Each loItem In loOperation.DataFilter.ApplicableItems
          Dim loDefault As FilterBase = aoDefaults.Find(loItem.Variable.GetValue)
          CheckFiltersMatch(loItem, loDefault, aoResult)
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' A missing default raises no issue. Byte and Int32 parameter defaults count only when they
  ''' select something (SelectAll, or at least one selected value), so an empty default never raises
  ''' DefaultNotUsed. Any other default type is always compared.
  ''' </summary>
  Private Shared Sub CheckFiltersMatch(aoFilter As FilterBase, aoDefaults As FilterBase, aoResult As FilterReviewResult)
    Dim loData As FilterParameterInt32 = Nothing
    Dim loParameter As FilterParameterByte = Nothing

    If aoDefaults IsNot Nothing Then
      If Utility.TryCast(Of FilterParameterByte)(aoDefaults, loParameter) Then
        If (loParameter.SelectAll.GetValue OrElse loParameter.SelectedValues.Length <> 0) AndAlso Not aoFilter.Matches(aoDefaults) Then
          aoResult.AddIssue(FilterReviewIssueType.DefaultNotUsed, aoDefaults.Variable.GetValue)
        End If
      ElseIf Utility.TryCast(Of FilterParameterInt32)(aoDefaults, loData) Then
        If (loData.SelectAll.GetValue OrElse loData.SelectedValues.Length <> 0) AndAlso Not aoFilter.Matches(aoDefaults) Then
          aoResult.AddIssue(FilterReviewIssueType.DefaultNotUsed, aoDefaults.Variable.GetValue)
        End If
      ElseIf Not aoFilter.Matches(aoDefaults) Then
        aoResult.AddIssue(FilterReviewIssueType.DefaultNotUsed, aoDefaults.Variable.GetValue)
      End If
    End If
  End Sub

  Private Shared Sub CheckFiltersOther(aoGroup As CombinedFilterGroup, aoLookupTables As LookupTables, aoResult As FilterReviewResult)
    ' Find the Operation Filter
    '   If it exists, make sure the name matches, and it has the proper Datalot selected and that the Datalot
    '     name ends with the Groupname
    Dim loOperation As OperationFilter = Nothing
    ' The operation checks further down need exactly one operation filter; with none or several,
    ' OperationFilterCount is recorded and those checks are skipped.
    If aoGroup Is Nothing Then
      aoResult.AddIssue(FilterReviewIssueType.GroupMissing)
    ElseIf aoGroup.OperationFilters.Count = 1 Then
      loOperation = aoGroup.OperationFilters.First
    Else
      aoResult.AddIssue(FilterReviewIssueType.OperationFilterCount)
    End If

    ' A data filter whose generator ID differs from the group's is recorded as CustomDataFilter.
    If aoGroup?.DataFilter.GeneratorID.GetValue() <> aoGroup?.GeneratorID Then
      aoResult.AddIssue(FilterReviewIssueType.CustomDataFilter)
    End If

    If loOperation IsNot Nothing Then
      If loOperation.Name.GetValue <> aoGroup.Name Then
        aoResult.AddIssue(FilterReviewIssueType.OperationFilterName)
      End If

      ' Check the data filter.
      Dim loDatalotTable As DynamicTable = aoLookupTables.Item(eLookupTable.Datalot)
      Dim loDesigns As FilterParameterInt32 = loOperation.DataFilter.ItemAsInt32(eFilterVariable.DesignName)
      Dim liDatalot As Int32
      ' With SelectAll the Datalot lookup table must hold exactly one entry. Otherwise exactly one
      ' design must be selected, and the group name must end with that datalot's table name. For
      ' example, if value 5 is selected and table entry 5 is "Lot A", the name must end with "Lot
      ' A".
      If loDesigns.SelectAll.GetValue Then
        If loDatalotTable.Count <> 1 Then
          aoResult.AddIssue(FilterReviewIssueType.DataLotCount)
        End If
      Else
        If loDesigns.SelectedValues.Length = 1 Then
          liDatalot = loDesigns.SelectedValues.GetValue(0)
        Else
          aoResult.AddIssue(FilterReviewIssueType.DataLotCount)
        End If

        If liDatalot <> eDesignName.None AndAlso Not aoGroup.Name.EndsWith(loDatalotTable(liDatalot), StringComparison.CurrentCulture) Then
          aoResult.AddIssue(FilterReviewIssueType.DataLotName)
        End If
      End If

      ' Check the time filter, if there is one
      Dim loTimeFilter As TimeFilter = Nothing
      ' No time filter is allowed; more than one records TimeFilterCount, and then the name is not
      ' checked against a date.
      If loOperation.TimeFilters.Count <> 0 Then
        If loOperation.TimeFilters.Count = 1 Then
          loTimeFilter = loOperation.TimeFilters.First
        Else
          aoResult.AddIssue(FilterReviewIssueType.TimeFilterCount)
        End If
      End If

      If loTimeFilter IsNot Nothing Then
        ' The date is written as two-digit month, day and year with the invariant culture, and
        ' these six digits must appear somewhere in the group name.
        Dim lsDate As String = loTimeFilter.SpecificValue.GetValue.ToString("MMddyy", System.Globalization.CultureInfo.InvariantCulture)
        If Not aoGroup.Name.Contains(lsDate) Then
          aoResult.AddIssue(FilterReviewIssueType.TimeFilterName)
        End If
      End If

      ' Check the location filters.  Should only be one inclusion filter.
      ' There may also be an exclusion filter.  If so, it should use the same Source,
      ' Alignment, Alignment File, and Line as the inclusion filter.
      Dim loInclusionFilter As LocationFilter = loOperation.LocationFilters.Inclusion
      If loInclusionFilter IsNot Nothing Then
        If Not CheckLocationFilterOffsets(loInclusionFilter, aoGroup.Name) Then
          aoResult.AddIssue(FilterReviewIssueType.LocationFilterOffsets)
        End If
      End If

      Dim loExclusionFilter As LocationFilter
      ' More than one exclusion filter records ExclusionFilterCount and skips the exclusion checks
      ' below.
      If loOperation.LocationFilters.LongCount(Function(item) item.IsExclusion.GetValue) > 1 Then
        'More than one exclusion filter
        aoResult.AddIssue(FilterReviewIssueType.ExclusionFilterCount)
        loExclusionFilter = Nothing
      Else
        loExclusionFilter = loOperation.LocationFilters.FirstOrDefault(Function(item) item.IsExclusion.GetValue)
      End If

      If loExclusionFilter IsNot Nothing Then
        If Not CheckLocationFilterOffsets(loExclusionFilter, aoGroup.Name) Then
          aoResult.AddIssue(FilterReviewIssueType.LocationExclusionOffsets)
        End If
      End If

      ' Any operation filter whose generator differs from the group's records
      ' CustomOperationFilter once.
      If aoGroup.OperationFilters.Any(Function(item) item.GeneratorID <> aoGroup.GeneratorID) Then
        aoResult.AddIssue(FilterReviewIssueType.CustomOperationFilter)
      End If

      ' An exclusion must share the inclusion's source, alignment file, alignment and line; each
      ' mismatch is a separate issue.
      If loInclusionFilter IsNot Nothing AndAlso loExclusionFilter IsNot Nothing Then
        If loExclusionFilter.Source.GetValue <> loInclusionFilter.Source.GetValue Then
          aoResult.AddIssue(FilterReviewIssueType.ExclusionFilterSource)
        End If
        If loExclusionFilter.AlignmentFileKey.GetValue <> loInclusionFilter.AlignmentFileKey.GetValue Then
          aoResult.AddIssue(FilterReviewIssueType.ExclusionFilterAlignmentFile)
        End If

        If loExclusionFilter.AlignmentKey.GetValue <> loInclusionFilter.AlignmentKey.GetValue Then
          aoResult.AddIssue(FilterReviewIssueType.ExclusionFilterAlignment)
        End If
        If loExclusionFilter.LineKey.GetValue <> loInclusionFilter.LineKey.GetValue Then
          aoResult.AddIssue(FilterReviewIssueType.ExclusionFilterLine)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns True for any source other than Offset. For an Offset source, both offsets must be
  ''' whole numbers and the group name must contain a token built from them: 0 gives CL, negatives
  ''' give their size plus L, positives their size plus R. For example, start -3 and stop 5 give
  ''' "3L-5R", and start 0 and stop 2 give "CL-2R".
  ''' </summary>
  Private Shared Function CheckLocationFilterOffsets(aFilter As LocationFilter, aGroupName As String) As Boolean
    Dim lbNoError As Boolean
    Dim lbError As Boolean

    If aFilter.Source.GetValue <> eLocationFilterSource.Offset Then
      lbNoError = True
    Else
      Dim lfValue As Single
      Dim liWhole As Int32

      Dim lsStart As String = ""
      lfValue = aFilter.OffsetStart.GetValue
      liWhole = CInt(lfValue)
      ' Accepts values within 0.001 of a whole number, so stored single-precision noise such as
      ' 2.0004 still counts as 2 and formats as "2".
      If Math.Abs(lfValue - liWhole) < 0.001 Then
        If lfValue = 0 Then
          lsStart = "CL-"
        ElseIf lfValue < 0 Then
          lfValue = -lfValue
          lsStart = lfValue.ToString("f0") & "L-"
        Else
          lsStart = lfValue.ToString("f0") & "R-"
        End If
      Else
        lbError = True
      End If

      lfValue = aFilter.OffsetStop.GetValue
      liWhole = CInt(lfValue)
      If Math.Abs(lfValue - liWhole) < 0.001 Then
        If lfValue = 0 Then
          lsStart &= "CL"
        ElseIf lfValue < 0 Then
          lfValue = -lfValue
          lsStart &= lfValue.ToString("f0") & "L"
        Else
          lsStart &= lfValue.ToString("f0") & "R"
        End If
      Else
        lbError = True
      End If

      ' This check runs even after a fractional offset has set the error, but the result is False
      ' either way.
      If Not aGroupName.Contains(lsStart) Then
        lbError = True
      End If

      lbNoError = Not lbError
    End If

    Return lbNoError
  End Function

  ''' <summary>
  ''' Runs only when settings exist. It compares the stored start and stop points of the inclusion
  ''' filter and the first exclusion filter with those of the operation filter named like the
  ''' settings group. Each distance is saved in the result, and the matching Exceeded flag is set
  ''' when it passes MaxLocationDifference.
  ''' </summary>
  Private Sub CheckLocationFilters(aoSettings As FilterReviewGroup, aoGroup As CombinedFilterGroup, aoResult As FilterReviewBoundaryResult)
    Dim loInclusionFilter As LocationFilter = Nothing
    Dim loExclusionFilter As LocationFilter = Nothing
    If aoSettings IsNot Nothing Then
      If aoGroup IsNot Nothing Then
        Dim loOperation As OperationFilter = aoGroup.OperationFilters.SingleOrDefault(Function(item) item.Name.GetValue = aoSettings.GroupName.GetValue)
        loInclusionFilter = loOperation?.LocationFilters.Inclusion
        loExclusionFilter = loOperation?.LocationFilters.Exclusions.FirstOrDefault
      End If

      ' Station differences are read in the unit of MaxLocationDifference so that they compare
      ' with it directly. For example, with a limit of 1, stations 100.0 and 101.5 differ by 1.5
      ' and set the Exceeded flag.
      Dim leUnit As eUnit = MaxLocationDifference.NumericInfo.Unit.ID
      Dim lfDifference As Double

      ' Coordinates take priority over stationing when both apply. The null-conditional test
      ' guards a missing inclusion filter before the direct access later in the same AndAlso
      ' chain.
      If UseCoordinates.GetValue AndAlso loInclusionFilter?.OffsetUseCoordinates.GetValue IsNot Nothing AndAlso loInclusionFilter.OffsetUseCoordinates.GetValue Then
        ' The distance comes from GeometryUtils.LineLengthDouble between the filter's start point
        ' and the stored start easting and northing.
        lfDifference = GeometryUtils.LineLengthDouble(loInclusionFilter.DefinitionEastings.GetValue(eBoundaryPoint.Start), loInclusionFilter.DefinitionNorthings.GetValue(eBoundaryPoint.Start), aoSettings.InclusionStartEasting.GetValue, aoSettings.InclusionStartNorthing.GetValue)
        aoResult.InclusionStartDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.InclusionStartDifferenceExceeded.SetValue(True)
        End If

        lfDifference = GeometryUtils.LineLengthDouble(loInclusionFilter.DefinitionEastings.GetValue(eBoundaryPoint.Stop), loInclusionFilter.DefinitionNorthings.GetValue(eBoundaryPoint.Stop), aoSettings.InclusionStopEasting.GetValue, aoSettings.InclusionStopNorthing.GetValue)
        aoResult.InclusionStopDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.InclusionStopDifferenceExceeded.SetValue(True)
        End If
      ElseIf loInclusionFilter?.OffsetUseStationing.GetValue IsNot Nothing AndAlso loInclusionFilter.OffsetUseStationing.GetValue AndAlso UseStations.GetValue Then
        lfDifference = Math.Abs(loInclusionFilter.OffsetStartStation.GetValue(leUnit) - aoSettings.InclusionStartStation.GetValue(leUnit))
        aoResult.InclusionStartDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.InclusionStartDifferenceExceeded.SetValue(True)
        End If

        lfDifference = Math.Abs(loInclusionFilter.OffsetStopStation.GetValue(leUnit) - aoSettings.InclusionStopStation.GetValue(leUnit))
        aoResult.InclusionStopDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.InclusionStopDifferenceExceeded.SetValue(True)
        End If
      End If

      ' The exclusion filter gets the same coordinate-or-station comparison, using the exclusion
      ' settings values.
      If UseCoordinates.GetValue AndAlso loExclusionFilter?.OffsetUseCoordinates.GetValue IsNot Nothing AndAlso loExclusionFilter.OffsetUseCoordinates.GetValue Then
        lfDifference = GeometryUtils.LineLengthDouble(loExclusionFilter.DefinitionEastings.GetValue(eBoundaryPoint.Start), loExclusionFilter.DefinitionNorthings.GetValue(eBoundaryPoint.Start), aoSettings.ExclusionStartEasting.GetValue, aoSettings.ExclusionStartNorthing.GetValue)
        aoResult.ExclusionStartDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.ExclusionStartDifferenceExceeded.SetValue(True)
        End If

        lfDifference = GeometryUtils.LineLengthDouble(loExclusionFilter.DefinitionEastings.GetValue(eBoundaryPoint.Stop), loExclusionFilter.DefinitionNorthings.GetValue(eBoundaryPoint.Stop), aoSettings.ExclusionStopEasting.GetValue, aoSettings.ExclusionStopNorthing.GetValue)
        aoResult.ExclusionStopDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.ExclusionStopDifferenceExceeded.SetValue(True)
        End If
      ElseIf loExclusionFilter?.OffsetUseStationing.GetValue IsNot Nothing AndAlso loExclusionFilter.OffsetUseStationing.GetValue AndAlso UseStations.GetValue Then
        lfDifference = Math.Abs(loExclusionFilter.OffsetStartStation.GetValue(leUnit) - aoSettings.ExclusionStartStation.GetValue(leUnit))
        aoResult.ExclusionStartDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.ExclusionStartDifferenceExceeded.SetValue(True)
        End If

        lfDifference = Math.Abs(loExclusionFilter.OffsetStopStation.GetValue(leUnit) - aoSettings.ExclusionStopStation.GetValue(leUnit))
        aoResult.ExclusionStopDifferenceDistance.SetValue(lfDifference)
        If lfDifference > MaxLocationDifference.GetValue Then
          aoResult.ExclusionStopDifferenceExceeded.SetValue(True)
        End If
      End If
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Converts MaxLocationDifference to the location unit, then passes the units on to every group
  ''' and every result, so all stored values use one set of units.
  ''' </summary>
  Friend Sub UpdateUnits(aoUnits As UnitInformation)
    ' Update the units.
    MaxLocationDifference.SetUnit(aoUnits.LocationUnit, True)

    For Each loItem In Me.Groups.Values
      loItem.UpdateUnits(aoUnits)
    Next

    For Each loItem In Me.Results
      loItem.UpdateUnits(aoUnits)
    Next
  End Sub
End Class
