' Supplies units and filter setups for the Norrilia machine category. UpdateFilterDefaults adds
' any missing Norrilia parameters to a stored defaults collection. The InitializeFilter overloads
' later look those parameters up in the selected defaults and add copies to a new filter. Find
' results are used without a check, so UpdateFilterDefaults must already have run on the selected
' defaults.
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' Helper class to create miscellaneous classes for the PMTP format.
''' </summary>
Public NotInheritable Class PmtpFactory

  ''' <summary>
  ''' Starts from the generic update with meters as the location unit, then overrides only the
  ''' moisture unit: TonsPerMeter3 when metric, PoundsPerFoot3 otherwise.
  ''' </summary>
  Public Shared Function CreateDefaultUnits(ByVal abUseMetric As Boolean) As UnitInformation
    Dim loInfo As New UnitInformation
    loInfo.Update(abUseMetric, eUnit.Meter)

    If abUseMetric Then
      loInfo.Units(eDataSource.Moisture) = eUnit.TonsPerMeter3
    Else
      loInfo.Units(eDataSource.Moisture) = eUnit.PoundsPerFoot3
    End If

    Return loInfo
  End Function

  ''' <summary>
  ''' Uses the Norrilia category of the selected filter defaults. Speed and SurfaceTemperature are
  ''' present there because UpdateFilterDefaults below adds them when missing.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As DataFilter, ByVal aoProject As MachineProject)
    ' Each copied parameter gets the Norrilia machine units set individually before it is added,
    ' and RefreshApplicability runs last, once both parameters are in the filter.
    Dim loUnit As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits(eMachineCategory.Norrilia)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters(eMachineCategory.Norrilia)

    Dim loParameter As FilterBase
    loParameter = loFilters.Find(eFilterVariable.Speed)
    loParameter = loParameter.Copy(True)
    loParameter.SetUnits(loUnit)
    aoFilter.Add(loParameter)

    loParameter = loFilters.Find(eFilterVariable.SurfaceTemperature)
    loParameter = loParameter.Copy(True)
    loParameter.SetUnits(loUnit)
    aoFilter.Add(loParameter)

    aoFilter.RefreshApplicability(aoProject)
  End Sub

  ''' <summary>
  ''' Sets the unit system on the whole operation filter first, then adds copies of four parameters
  ''' without setting units on each one.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As OperationFilter)
    Dim loUnit As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits(eMachineCategory.Norrilia)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters(eMachineCategory.Norrilia)
    aoFilter.SetUnitSystem(loUnit)

    Dim loParameter As FilterBase
    loParameter = loFilters.Find(eFilterVariable.FileID)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)

    loParameter = loFilters.Find(eFilterVariable.MachineID)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)

    loParameter = loFilters.Find(eFilterVariable.SensorLocation)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)

    loParameter = loFilters.Find(eFilterVariable.ColdEdgeAndBracket)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)

  End Sub

  ''' <summary>
  ''' An override filter receives only the machine ID parameter.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As OverrideFilter)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters(eMachineCategory.Norrilia)
    Dim loParameter As FilterBase = loFilters.Find(eFilterVariable.MachineID)
    loParameter = loParameter.Copy(True)
    aoFilter.DataFilter.Add(loParameter)
  End Sub

  ''' <summary>
  ''' Adds each missing parameter with its starting settings and leaves entries already present
  ''' untouched. Running it again on loaded defaults therefore keeps the user's changes and adds
  ''' nothing twice.
  ''' </summary>
  Friend Shared Sub UpdateFilterDefaults(ByVal aoFilters As FilterCollection)
    If Not aoFilters.Contains(eFilterVariable.Speed) Then
      ' Speed is added with no comparison or bounds set here.
      Dim loParameter As New FilterParameterSingle
      loParameter.Variable.SetValue(eFilterVariable.Speed)
      aoFilters.Add(loParameter)

    End If

    If Not aoFilters.Contains(eFilterVariable.SurfaceTemperature) Then
      Dim loParameter As New FilterParameterSingle
      loParameter.Variable.SetValue(eFilterVariable.SurfaceTemperature)
      loParameter.MinComparison.SetValue(eComparison.GreaterThanOrEqualTo)
      ' The unit is set before the value, so 180 is taken as degrees Fahrenheit, and the resulting
      ' rule keeps readings at or above 180 °F.
      loParameter.MinValue.SetUnit(eUnit.DegreeFahrenheit, False)
      loParameter.MinValue.SetValue(180)
      aoFilters.Add(loParameter)
    End If

    If Not aoFilters.Contains(eFilterVariable.SensorLocation) Then
      ' Sensor location uses a byte parameter, while file and machine IDs use Int32 ones; all
      ' three start with everything selected.
      Dim loParameter As New FilterParameterByte
      loParameter.SelectAll.SetValue(True)
      loParameter.Variable.SetValue(eFilterVariable.SensorLocation)
      aoFilters.Add(loParameter)
    End If

    If Not aoFilters.Contains(eFilterVariable.FileID) Then
      Dim loParameter As New FilterParameterInt32
      loParameter.SelectAll.SetValue(True)
      loParameter.Variable.SetValue(eFilterVariable.FileID)
      aoFilters.Add(loParameter)
    End If

    If Not aoFilters.Contains(eFilterVariable.MachineID) Then
      Dim loParameter As New FilterParameterInt32
      loParameter.SelectAll.SetValue(True)
      loParameter.Variable.SetValue(eFilterVariable.MachineID)
      aoFilters.Add(loParameter)
    End If

    If Not aoFilters.Contains(eFilterVariable.ColdEdgeAndBracket) Then
      ' Cold edge filtering defaults to the Slope1 method.
      Dim loFilter As New ColdEdgeFilter
      loFilter.Method.SetValue(eColdEdgeFilterMethod.Slope1)
      loFilter.Variable.SetValue(eFilterVariable.ColdEdgeAndBracket)
      aoFilters.Add(loFilter)
    End If

  End Sub

End Class
