''' <summary>
''' Factory class for creating default objects for a dielectric machine
''' </summary>
Public NotInheritable Class DielectricFactory

  ''' <summary>
  ''' Same body as CompactorFactory.CreateDefaultUnits: Update sets the metric or imperial base,
  ''' then the IR temperature source is forced to Celsius when metric and Fahrenheit otherwise.
  ''' </summary>
  Public Shared Function CreateDefaultUnits(ByVal abUseMetric As Boolean) As UnitInformation

    Dim loUnits As UnitInformation = New UnitInformation
    loUnits.Update(abUseMetric, LORDATIX.Units.eUnit.Second)

    If abUseMetric Then
      loUnits.Units(Norrilia.Readers.eDataSource.TemperatureIR) = LORDATIX.Units.eUnit.DegreeCels
    Else
      loUnits.Units(Norrilia.Readers.eDataSource.TemperatureIR) = LORDATIX.Units.eUnit.DegreeFahr
    End If

    Return loUnits
  End Function

  ''' <summary>
  ''' Adds a default parameter for each dielectric variable not already in the collection and never
  ''' alters existing ones, so saved settings are kept and a repeated call adds nothing. Twelve
  ''' variables are covered. The seven Single measurement parameters are created without SelectAll.
  ''' The sensor ID, sensor offset, sensor location, file ID and machine ID parameters start with
  ''' SelectAll set.
  ''' </summary>
  Friend Shared Sub UpdateFilterDefaults(aoFilters As FilterCollection)

    If Not aoFilters.Contains(eFilterVariable.AirVoids) Then
      Dim loAirVoids As FilterParameterSingle = New FilterParameterSingle()
      loAirVoids.Variable.SetValue(eFilterVariable.AirVoids)
      aoFilters.Add(loAirVoids)
    End If
    If Not aoFilters.Contains(eFilterVariable.Dielectric) Then
      Dim loDielectric As FilterParameterSingle = New FilterParameterSingle()
      loDielectric.Variable.SetValue(eFilterVariable.Dielectric)
      aoFilters.Add(loDielectric)
    End If

    If Not aoFilters.Contains(eFilterVariable.DielectricDensity) Then
      Dim loDensity As FilterParameterSingle = New FilterParameterSingle()
      loDensity.Variable.SetValue(eFilterVariable.DielectricDensity)
      aoFilters.Add(loDensity)
    End If

    If Not aoFilters.Contains(eFilterVariable.DielectricHeight) Then
      Dim loDielHeight As FilterParameterSingle = New FilterParameterSingle()
      loDielHeight.Variable.SetValue(eFilterVariable.DielectricHeight)
      aoFilters.Add(loDielHeight)
    End If

    If Not aoFilters.Contains(eFilterVariable.DielectricQuality) Then
      Dim loDielQuality As FilterParameterSingle = New FilterParameterSingle()
      loDielQuality.Variable.SetValue(eFilterVariable.DielectricQuality)
      aoFilters.Add(loDielQuality)
    End If

    If Not aoFilters.Contains(eFilterVariable.Speed) Then
      Dim loSpeed As FilterParameterSingle = New FilterParameterSingle()
      loSpeed.Variable.SetValue(eFilterVariable.Speed)
      aoFilters.Add(loSpeed)
    End If

    If Not aoFilters.Contains(eFilterVariable.SurfaceTemperature) Then
      Dim loLastTempProbe As FilterParameterSingle = New FilterParameterSingle()
      loLastTempProbe.Variable.SetValue(eFilterVariable.SurfaceTemperature)
      aoFilters.Add(loLastTempProbe)
    End If

    If Not aoFilters.Contains(eFilterVariable.SensorID) Then
      Dim loSensorID As FilterParameterInt32 = New FilterParameterInt32()
      loSensorID.SelectAll.SetValue(True)
      loSensorID.Variable.SetValue(eFilterVariable.SensorID)
      aoFilters.Add(loSensorID)
    End If

    If Not aoFilters.Contains(eFilterVariable.SensorOffset) Then
      Dim loSensorOffset As FilterParameterInt32 = New FilterParameterInt32()
      loSensorOffset.SelectAll.SetValue(True)
      loSensorOffset.Variable.SetValue(eFilterVariable.SensorOffset)
      aoFilters.Add(loSensorOffset)
    End If

    If Not aoFilters.Contains(eFilterVariable.SensorLocation) Then
      Dim loSensorLocation As FilterParameterByte = New FilterParameterByte()
      loSensorLocation.SelectAll.SetValue(True)
      loSensorLocation.Variable.SetValue(eFilterVariable.SensorLocation)
      aoFilters.Add(loSensorLocation)
    End If

    If Not aoFilters.Contains(eFilterVariable.FileID) Then
      Dim loFileID As FilterParameterInt32 = New FilterParameterInt32()
      loFileID.SelectAll.SetValue(True)
      loFileID.Variable.SetValue(eFilterVariable.FileID)
      aoFilters.Add(loFileID)
    End If

    If Not aoFilters.Contains(eFilterVariable.MachineID) Then
      Dim loMachineID As FilterParameterInt32 = New FilterParameterInt32()
      loMachineID.SelectAll.SetValue(True)
      loMachineID.Variable.SetValue(eFilterVariable.MachineID)
      aoFilters.Add(loMachineID)
    End If

  End Sub

  ''' <summary>
  ''' Copies the seven dielectric measurement defaults into a data filter, each through Copy(True)
  ''' and each given the current dielectric units; unlike the roller version, every entry here
  ''' receives units. Find's result is used directly, so the selected dielectric defaults must
  ''' already contain these variables, which UpdateFilterDefaults adds when it runs on that
  ''' collection.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.DataFilter)

    Dim loUnits As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits.Item(Readers.eMachineCategory.Dielectric)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Dielectric)

    Dim loFilter As FilterBase = loFilters.Find(eFilterVariable.AirVoids)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.Dielectric)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.DielectricDensity)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.DielectricHeight)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.DielectricQuality)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.Speed)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SurfaceTemperature)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

  End Sub

  ''' <summary>
  ''' Initializes a <see cref="OperationFilter"/> for usage with a dielectric machine
  ''' </summary>
  ''' <param name="aoFilter">A <see cref="OperationFilter"/></param>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OperationFilter)

    ' Units are applied once at the end through SetUnitSystem rather than per entry.
    Dim loUnits As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits.Item(Readers.eMachineCategory.Dielectric)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Dielectric)

    ' File ID, machine ID and the three sensor identifiers go into the inner data filter in this
    ' order, all as copies with no per-entry units.
    Dim loFilter As FilterBase = loFilters.Find(eFilterVariable.FileID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.MachineID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SensorLocation)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SensorID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SensorOffset)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    ' Adds one function selection for the dielectric data source; the roller overload adds none.
    aoFilter.FunctionSelections.Add(New FunctionSelection(Readers.eDataSource.Dielectric))

    aoFilter.SetUnitSystem(loUnits)

  End Sub

  ''' <summary>
  ''' Override filters get only machine ID, sensor ID and sensor offset. No unit information is read
  ''' or applied here, unlike the roller override, which sets units on surface temperature.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OverrideFilter)

    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Dielectric)
    ' Find's result is used without a Nothing check, so the dielectric defaults must already hold
    ' these three variables.
    Dim loFilter As FilterBase = loFilters.Find(eFilterVariable.MachineID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SensorID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SensorOffset)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

  End Sub

End Class
