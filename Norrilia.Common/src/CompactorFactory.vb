' Supplies defaults for roller machines: a fixed list of the ICMV filter variables, default unit
' settings, default filter parameters, and the initial contents of data, operation and override
' filters. UpdateFilterDefaults fills a FilterCollection with any default parameters it lacks. The
' InitializeFilter overloads later look variables up in the workspace's selected roller defaults,
' add copies of them, and apply the current roller units to some. Those lookups use Find's result
' without a Nothing check, so the selected roller defaults must already hold every variable
' requested; each one is among those UpdateFilterDefaults adds when missing.
Imports System.Collections.ObjectModel

Public NotInheritable Class CompactorFactory

  ''' <summary>
  ''' Seventeen ICMV filter variables, built once by the shared constructor. The collection behind
  ''' the read-only wrapper is referenced only inside that constructor, so the list stays as built.
  ''' </summary>
  Private Shared _IcmvFilters As ReadOnlyCollection(Of eFilterVariable)
  Public Shared ReadOnly Property IcmvFilters As ReadOnlyCollection(Of eFilterVariable)
    Get
      Return _IcmvFilters
    End Get
  End Property
  Shared Sub New()

    Dim coIcmvFilters As Collection(Of eFilterVariable) = New Collection(Of eFilterVariable)
    coIcmvFilters.Add(eFilterVariable.IcmvBomagCmv)
    coIcmvFilters.Add(eFilterVariable.IcmvCaterpillarCMV)
    coIcmvFilters.Add(eFilterVariable.IcmvCCV)
    coIcmvFilters.Add(eFilterVariable.IcmvDynapacCMV)
    coIcmvFilters.Add(eFilterVariable.IcmvDynapacEVIB1)
    coIcmvFilters.Add(eFilterVariable.IcmvDynapacEVIB2)
    coIcmvFilters.Add(eFilterVariable.IcmvEconomizer)
    coIcmvFilters.Add(eFilterVariable.IcmvEDV)
    coIcmvFilters.Add(eFilterVariable.IcmvEVIB)
    coIcmvFilters.Add(eFilterVariable.IcmvHMV)
    coIcmvFilters.Add(eFilterVariable.IcmvLeicaCMV)
    coIcmvFilters.Add(eFilterVariable.IcmvMCI)
    coIcmvFilters.Add(eFilterVariable.IcmvMDP)
    coIcmvFilters.Add(eFilterVariable.IcmvTopconCMV)
    coIcmvFilters.Add(eFilterVariable.IcmvTrimbleCMV)

    coIcmvFilters.Add(eFilterVariable.IcmvVoelkelCMV)
    coIcmvFilters.Add(eFilterVariable.IcmvVolvoCMV)
    _IcmvFilters = New ReadOnlyCollection(Of eFilterVariable)(coIcmvFilters)

  End Sub

  ''' <summary>
  ''' Update sets the metric or imperial base for the flag. The IR temperature source is then
  ''' overridden to Celsius when metric and Fahrenheit otherwise.
  ''' DielectricFactory.CreateDefaultUnits has the same body.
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
  ''' Adds a default parameter for each roller variable not yet present and leaves existing entries
  ''' untouched, so saved settings are kept and a second call adds nothing. The Byte and Int32
  ''' parameters (compaction mode, roller direction, pass count, file ID and machine ID) start with
  ''' SelectAll set; the Single parameters are created without it.
  ''' </summary>
  Friend Shared Sub UpdateFilterDefaults(ByVal aoFilters As FilterCollection)

    If Not aoFilters.Contains(eFilterVariable.Amplitude) Then
      Dim loAmplitude As FilterParameterSingle = New FilterParameterSingle()
      loAmplitude.Variable.SetValue(eFilterVariable.Amplitude)
      aoFilters.Add(loAmplitude)
    End If

    If Not aoFilters.Contains(eFilterVariable.CompactionMode) Then
      Dim loCompactionMode As FilterParameterByte = New FilterParameterByte()
      loCompactionMode.SelectAll.SetValue(True)
      loCompactionMode.Variable.SetValue(eFilterVariable.CompactionMode)
      aoFilters.Add(loCompactionMode)
    End If
    If Not aoFilters.Contains(eFilterVariable.RollerDirection) Then
      Dim loRollerDirection As FilterParameterByte = New FilterParameterByte()
      loRollerDirection.SelectAll.SetValue(True)
      loRollerDirection.Variable.SetValue(eFilterVariable.RollerDirection)
      aoFilters.Add(loRollerDirection)
    End If
    If Not aoFilters.Contains(eFilterVariable.Speed) Then
      Dim loSpeed As FilterParameterSingle = New FilterParameterSingle()
      loSpeed.Variable.SetValue(eFilterVariable.Speed)
      aoFilters.Add(loSpeed)
    End If
    If Not aoFilters.Contains(eFilterVariable.Frequency) Then
      Dim loFrequency As FilterParameterSingle = New FilterParameterSingle()
      loFrequency.Variable.SetValue(eFilterVariable.Frequency)
      aoFilters.Add(loFrequency)
    End If
    If Not aoFilters.Contains(eFilterVariable.PassCount) Then
      Dim loPassCount As FilterParameterInt32 = New FilterParameterInt32()
      loPassCount.SelectAll.SetValue(True)
      loPassCount.Variable.SetValue(eFilterVariable.PassCount)
      aoFilters.Add(loPassCount)
    End If
    If Not aoFilters.Contains(eFilterVariable.SurfaceTemperature) Then
      Dim loLastTempProbe As FilterParameterSingle = New FilterParameterSingle()
      loLastTempProbe.Variable.SetValue(eFilterVariable.SurfaceTemperature)
      aoFilters.Add(loLastTempProbe)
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
    If Not aoFilters.Contains(eFilterVariable.ICImpacts) Then
      Dim loImpacts As FilterParameterSingle = New FilterParameterSingle()
      loImpacts.Variable.SetValue(eFilterVariable.ICImpacts)
      aoFilters.Add(loImpacts)
    End If
    ' Creates one Single parameter per entry in IcmvFilters, so a variable added to that list gets
    ' a default here automatically.
    For Each leVariable As eFilterVariable In CompactorFactory.IcmvFilters
      If Not aoFilters.Contains(leVariable) Then
        Dim loIcmv As FilterParameterSingle = New FilterParameterSingle()
        loIcmv.Variable.SetValue(leVariable)
        aoFilters.Add(loIcmv)
      End If
    Next

  End Sub

  ''' <summary>
  ''' Only amplitude, frequency, speed, surface temperature and IcmvEVIB receive the current roller
  ''' units; the other entries are added as copied. Each entry added is the Copy(True) result, not
  ''' the stored default object.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.DataFilter)

    Dim loUnits As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits.Item(Readers.eMachineCategory.Roller)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Roller)

    Dim loFilter As FilterBase = loFilters.Find(eFilterVariable.Amplitude)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.CompactionMode)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.RollerDirection)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.Frequency)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.ICImpacts)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.PassCount)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.Speed)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SurfaceTemperature)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    ' The ICMV entries are listed one by one rather than read from IcmvFilters, and Bomag comes
    ' last here but first in that list. A new ICMV variable must therefore be added here as well
    ' as to the list.
    loFilter = loFilters.Find(eFilterVariable.IcmvCaterpillarCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvCCV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvDynapacCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvDynapacEVIB1)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvDynapacEVIB2)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvEconomizer)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvEDV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvEVIB)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvHMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvLeicaCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvMCI)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvMDP)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvTopconCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvTrimbleCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvVoelkelCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvVolvoCMV)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.IcmvBomagCmv)
    loFilter = loFilter.Copy(True)
    aoFilter.Add(loFilter)

  End Sub

  ''' <summary>
  ''' Adds the file ID and machine ID defaults to the operation filter's inner data filter. It then
  ''' applies the roller units to the whole operation filter through SetUnitSystem, after those
  ''' entries exist.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OperationFilter)

    Dim loUnits As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits.Item(Readers.eMachineCategory.Roller)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Roller)

    Dim loFilter As FilterBase = loFilters.Find(eFilterVariable.FileID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.MachineID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    aoFilter.SetUnitSystem(loUnits)
  End Sub

  ''' <summary>
  ''' Adds machine ID, compaction mode, surface temperature and pass count to the override filter's
  ''' data filter. Only surface temperature gets units, and unlike the operation overload, no
  ''' SetUnitSystem call is made.
  ''' </summary>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OverrideFilter)

    Dim loFilter As FilterBase
    Dim loUnits As UnitInformation = Workspace.Options.CurrentUnits.MachineUnits.Item(Readers.eMachineCategory.Roller)
    Dim loFilters As FilterCollection = Workspace.Options.SelectedFilterDefaults.Filters.Item(Readers.eMachineCategory.Roller)

    loFilter = loFilters.Find(eFilterVariable.MachineID)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.CompactionMode)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.SurfaceTemperature)
    loFilter = loFilter.Copy(True)
    loFilter.SetUnits(loUnits)
    aoFilter.DataFilter.Add(loFilter)

    loFilter = loFilters.Find(eFilterVariable.PassCount)
    loFilter = loFilter.Copy(True)
    aoFilter.DataFilter.Add(loFilter)

  End Sub

End Class
