Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

''' <summary>The filter library collection is a dictionary of machine filter libraries by machine category. It offers methods to access and delete the specific filters.</summary>
Public NotInheritable Class FilterLibraryCollection
   Inherits Dictionary(Of Readers.eMachineCategory, FilterLibrary)

   ''' <summary>
   ''' Holds the filter instances passed to the public AddFilter overloads, while each category
   ''' library holds per-machine copies that share the same key.
   ''' </summary>
   Public ReadOnly Property ProjectLibrary As FilterLibrary
      Get
         Return (_ProjectLibrary)
      End Get
   End Property
   Private _ProjectLibrary As FilterLibrary

   ''' <summary>Constructor.</summary>
   Public Sub New(aoProjectLibrary As FilterLibrary)
      _ProjectLibrary = aoProjectLibrary
   End Sub

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the project library and the machine's library.</summary>
   ''' <param name="aoFilter">The filter to be added to the filter libraries.</param>
   ''' <param name="aoMachines">The machines for which the filter is to be added.</param>
   Public Sub AddFilter(aoFilter As OperationFilter, aoMachines As MachineProjectCollection)

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")
      If (aoMachines Is Nothing) Then Throw New ArgumentNullException("aoMachines")

      ' Copies are added to the machine libraries before the original goes into the project
      ' library. If a copy throws, the project library is left unchanged. An empty collection
      ' updates only the project library.
      For Each loMachine As MachineProject In aoMachines
         AddFilter(aoFilter, loMachine)
      Next

      ProjectLibrary.OperationFilters.Add(aoFilter)

   End Sub

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the machine's library.</summary>
   ''' <param name="aoFilter">The filter to be added to the filter library.</param>
   ''' <param name="aoMachine">The machine for which the filter is to be added.</param>
   Friend Function AddFilter(aoFilter As OperationFilter, aoMachine As MachineProject) As OperationFilter

      Dim loLibrary As FilterLibrary = Nothing,
          loFilter As OperationFilter

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")
      If (aoMachine Is Nothing) Then Throw New ArgumentNullException("aoMachine")

      ' The copy keeps the source key so that DeleteFilter can remove every copy by that one
      ' key. Only the name is carried over; the other settings come from InitializeFilter.
      loFilter = New OperationFilter(aoFilter.Key)
      loFilter.Name.SetValue(aoFilter.Name.GetValue())

      Call MachineFactory.InitializeFilter(loFilter, aoMachine)

      ' A machine whose category has no library still gets an initialized copy, but it is not
      ' stored. This overload still returns it to the caller.
      If (MyBase.TryGetValue(aoMachine.Category, loLibrary)) Then
         loLibrary.OperationFilters.Add(loFilter)
      End If

      Return (loFilter)

   End Function

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the machine libraries.</summary>
   ''' <param name="aoFilter">The filter to be added to the filter library.</param>
   ''' <param name="aoMachines">The machines for which the filter is to be added.</param>
   Public Sub AddFilter(aoFilter As DataFilter, aoMachines As MachineProjectCollection)

      If (aoMachines Is Nothing) Then Throw New ArgumentNullException("aoMachines")
      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")

      For Each loMachine As MachineProject In aoMachines
         AddFilter(aoFilter, loMachine)
      Next

      ProjectLibrary.DataFilters.Add(aoFilter)

   End Sub

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the machine's library.</summary>
   ''' <param name="aoFilter">The filter to be added to the filter library.</param>
   ''' <param name="aoMachine">The machine for which the filter is to be added.</param>
   Friend Sub AddFilter(aoFilter As DataFilter, aoMachine As MachineProject)

      Dim loFilter As DataFilter, loLibrary As FilterLibrary = Nothing

      If (aoMachine Is Nothing) Then Throw New ArgumentNullException("aoMachine")
      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")

      ' Data filters are built by the factory for the machine rather than constructed here. The
      ' source key is passed so that deletion by key reaches this copy too.
      loFilter = MachineFactory.CreateDataFilter(aoMachine, aoFilter.Key)
      loFilter.Name.SetValue(aoFilter.Name.GetValue())

      If (MyBase.TryGetValue(aoMachine.Category, loLibrary)) Then
         loLibrary.DataFilters.Add(loFilter)
      End If

   End Sub

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the project library and the machine's library.</summary>
   ''' <param name="aoFilter">The filter to be added both to project library and filter library.</param>
   ''' <param name="aoMachines">The machine for which the filter is to be added.</param>
   Public Sub AddFilter(aoFilter As OverrideFilter, aoMachines As MachineProjectCollection)

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")
      If (aoMachines Is Nothing) Then Throw New ArgumentNullException("aoMachines")

      For Each loMachine As MachineProject In aoMachines
         AddFilter(aoFilter, loMachine)
      Next

      ProjectLibrary.OverrideFilters.Add(aoFilter)

   End Sub

   ''' <summary>Creates a copy of <paramref name="aoFilter"/>, initializes the filter data records and adds the copied filter to the machine's library.</summary>
   ''' <param name="aoFilter">The filter to be added to the filter library.</param>
   ''' <param name="aoMachine">The machine for which the filter is to be added.</param>
   Friend Sub AddFilter(aoFilter As OverrideFilter, aoMachine As MachineProject)

      Dim loLibrary As FilterLibrary = Nothing,
         loFilter As OverrideFilter

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")
      If (aoMachine Is Nothing) Then Throw New ArgumentNullException("aoMachine")

      loFilter = New OverrideFilter(aoFilter.Key)
      loFilter.Name.SetValue(aoFilter.Name.GetValue())

      Call MachineFactory.InitializeFilter(loFilter, aoMachine)

      If (MyBase.TryGetValue(aoMachine.Category, loLibrary)) Then
         loLibrary.OverrideFilters.Add(loFilter)
      End If

   End Sub

   ''' <summary>Deletes a filter from each machine's library.</summary>
   ''' <param name="aoFilter">The filter to be deleted from the libraries.</param>
   Public Sub DeleteFilter(aoFilter As DataFilter)

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")

      ' Removes by key from every category library, not only those of machines the filter was
      ' added for, and then from the project library.
      For Each loLibrary As FilterLibrary In MyBase.Values
         loLibrary.DataFilters.Remove(aoFilter.Key)
      Next

      ProjectLibrary.DataFilters.Remove(aoFilter.Key)

   End Sub

   ''' <summary>Deletes a filter from each machine's library.</summary>
   ''' <param name="aoFilter">The filter to be deleted from the libraries.</param>
   Public Sub DeleteFilter(aoFilter As OperationFilter)

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")

      For Each loLibrary As FilterLibrary In MyBase.Values
         loLibrary.OperationFilters.Remove(aoFilter.Key)
      Next

      ProjectLibrary.OperationFilters.Remove(aoFilter.Key)

   End Sub

   ''' <summary>Deletes a filter from each machine's library.</summary>
   ''' <param name="aoFilter">The filter to be deleted from the libraries.</param>
   Public Sub DeleteFilter(aoFilter As OverrideFilter)

      If (aoFilter Is Nothing) Then Throw New ArgumentNullException("aoFilter")

      For Each loLibrary As FilterLibrary In MyBase.Values
         loLibrary.OverrideFilters.Remove(aoFilter.Key)
      Next

      ProjectLibrary.OverrideFilters.Remove(aoFilter.Key)

   End Sub

End Class
