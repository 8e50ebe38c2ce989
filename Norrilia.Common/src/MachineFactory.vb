''' <summary>
''' Routes filter setup to the factory that matches a machine's category: roller, dielectric or
''' Pmtp. Data filters are created here and filled by that factory. Operation and override filters
''' are passed in, filled, and then have their inner data filter's applicability refreshed against
''' the machine.
''' </summary>
Public NotInheritable Class MachineFactory

#Region " Methods "

  Friend Shared Function CreateDataFilter(ByVal aoMachine As MachineProject) As Common.DataFilter
    ' Overload with no key; the filter is filled exactly as in the keyed overload.
    Return CreateDataFilter(aoMachine, "")
  End Function

  ''' <summary>
  ''' A category other than roller, dielectric or Pmtp matches no Case, so the filter is returned
  ''' with nothing added here. Only the Pmtp factory also receives the machine.
  ''' </summary>
  Friend Shared Function CreateDataFilter(ByVal aoMachine As MachineProject, ByVal asFilterKey As String) As Common.DataFilter
    Dim loDataFilter As DataFilter = New DataFilter(asFilterKey)
    Select Case aoMachine.Category
      Case Readers.eMachineCategory.Roller
        CompactorFactory.InitializeFilter(loDataFilter)
      Case Readers.eMachineCategory.Dielectric
        DielectricFactory.InitializeFilter(loDataFilter)
      Case Readers.eMachineCategory.Pmtp
        PmtpFactory.InitializeFilter(loDataFilter, aoMachine)
    End Select
    Return loDataFilter
  End Function

  ''' <summary>
  ''' Initializes a <see cref="OperationFilter"/> for usage with a machine
  ''' </summary>
  ''' <param name="aoFilter">A <see cref="OperationFilter"/></param>
  ''' <param name="aoMachine">A <see cref="MachineProject"/></param>
  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OperationFilter, ByVal aoMachine As MachineProject)

    Select Case aoMachine.Category
      Case Readers.eMachineCategory.Roller
        CompactorFactory.InitializeFilter(aoFilter)
      Case Readers.eMachineCategory.Dielectric
        DielectricFactory.InitializeFilter(aoFilter)
      Case Readers.eMachineCategory.Pmtp
        PmtpFactory.InitializeFilter(aoFilter)
    End Select

    ' Runs for every category, including one that no Case matched, after the defaults are in
    ' place.
    aoFilter.DataFilter.RefreshApplicability(aoMachine)

  End Sub

  Friend Shared Sub InitializeFilter(ByVal aoFilter As Common.OverrideFilter, ByVal aoMachine As MachineProject)

    Select Case aoMachine.Category
      Case Readers.eMachineCategory.Roller
        CompactorFactory.InitializeFilter(aoFilter)
      Case Readers.eMachineCategory.Dielectric
        DielectricFactory.InitializeFilter(aoFilter)
      Case Readers.eMachineCategory.Pmtp
        PmtpFactory.InitializeFilter(aoFilter)
    End Select

    ' As in the operation overload, applicability is refreshed after filling, whatever the
    ' category.
    aoFilter.DataFilter.RefreshApplicability(aoMachine)

  End Sub

#End Region 'Methods

End Class
