' Builds per-category filter defaults and sets up generic operation filters. CreateFilterDefaults
' makes sure each machine category has a collection, lets that category's factory add any missing
' parameters, and then applies units. Options calls it both for brand-new defaults and for entries
' read from file.
Imports Norrilia.Readers
Imports LORDATIX.Units
Imports Norrilia.Languages

Public NotInheritable Class ProjectFactory

#Region " Filter Defaults "
  ''' <summary>
  ''' Returns a new FilterDefaults completed by the overload below.
  ''' </summary>
  Public Shared Function CreateFilterDefaults(ByVal aUnitManager As UnitManager) As FilterDefaults
    Dim loDefaults As New FilterDefaults
    CreateFilterDefaults(loDefaults, aUnitManager)

    Return loDefaults
  End Function

  ''' <summary>
  ''' Gets or creates the collection for each category; existing collections are updated in place,
  ''' so loaded settings survive. Units are applied last, so parameters added here receive them too.
  ''' </summary>
  Public Shared Sub CreateFilterDefaults(ByVal aoDefaults As FilterDefaults, ByVal aUnitManager As UnitManager)
    'The order of adding the collections needs to be the same order as the respective categories in eMachineCategory
    Dim loCollection As FilterCollection = Nothing
    If Not aoDefaults.Filters.TryGetValue(eMachineCategory.Paver, loCollection) Then
      loCollection = New FilterCollection()
      aoDefaults.Filters.Add(eMachineCategory.Paver, loCollection)
    End If
    FilterLibrary.UpdateFilterDefaults(loCollection)

    If Not aoDefaults.Filters.TryGetValue(eMachineCategory.Compactor, loCollection) Then
      loCollection = New FilterCollection()
      aoDefaults.Filters.Add(eMachineCategory.Compactor, loCollection)
    End If
    CompactorFactory.UpdateFilterDefaults(loCollection)

    If Not aoDefaults.Filters.TryGetValue(eMachineCategory.MillingMachine, loCollection) Then
      loCollection = New FilterCollection()
      aoDefaults.Filters.Add(eMachineCategory.MillingMachine, loCollection)
    End If
    DielectricFactory.UpdateFilterDefaults(loCollection)

    If Not aoDefaults.Filters.TryGetValue(eMachineCategory.Norrilia, loCollection) Then
      loCollection = New FilterCollection()
      aoDefaults.Filters.Add(eMachineCategory.Norrilia, loCollection)
    End If
    PmtpFactory.UpdateFilterDefaults(loCollection)

    aoDefaults.SetUnits(aUnitManager)
  End Sub
#End Region

  ''' <summary>
  ''' Uses the Paver category and generic units, and expects at least one location filter, since
  ''' First throws on an empty list.
  ''' </summary>
  Public Shared Sub InitializeFilter(ByVal aoFilter As OperationFilter, ByVal aoProject As Project)
    Dim loUnit As UnitInformation = Workspace.Options.CurrentUnits.GenericUnits
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters(eMachineCategory.Paver)

    Dim loLocationFilter As LocationFilter = aoFilter.LocationFilters.First
    Dim loAlignmentFiles As AlignmentFileCollection = aoProject.AlignmentFiles
    ' Offsets use stationing when any alignment in any file has a station region, otherwise
    ' coordinates; exactly one of the two is switched on.
    If loAlignmentFiles.Any(Function(item) item.Alignments.Any(Function(item2) item2.StationRegions.Count > 0)) Then
      loLocationFilter.OffsetUseCoordinates.SetValue(False)
      loLocationFilter.OffsetUseStationing.SetValue(True)
    Else
      loLocationFilter.OffsetUseCoordinates.SetValue(True)
      loLocationFilter.OffsetUseStationing.SetValue(False)
    End If

    Dim loParameter As FilterBase

    loParameter = loFilters.Find(eFilterVariable.DesignName)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)

    ' Units are set after the design name parameter is added, and then applicability is refreshed
    ' against the project.
    aoFilter.SetUnitSystem(loUnit)
    aoFilter.DataFilter.RefreshApplicability(aoProject)

  End Sub

End Class
