' An analysis navigation key of level, machine category, measurement and two string keys, plus a
' tree node that carries one such key and can search its subtree for a node with an equal key.
' Each property is fixed by the chosen constructor, and any part left out keeps its None, Unknown
' or empty default.
Imports Norrilia.Readers

Public NotInheritable Class AnalysisNavigationKey
   Public ReadOnly Property NavigationLevel As AnalysisNavigationLevel = AnalysisNavigationLevel.None
   Public ReadOnly Property MachineType As eMachineCategory = eMachineCategory.Unknown
   Public ReadOnly Property Measurement As eDataSource = eDataSource.None
   Public ReadOnly Property AnalysisKey As String = String.Empty
   Public ReadOnly Property SublotsKey As String = String.Empty

   ''' <summary>
   ''' Leaves every part at its default value.
   ''' </summary>
   Public Sub New()
      ' do nothing
   End Sub

   Friend Sub New(aiLevel As AnalysisNavigationLevel)
      NavigationLevel = aiLevel
   End Sub

   Public Sub New(aiLevel As AnalysisNavigationLevel, aMachineCategory As eMachineCategory)
      NavigationLevel = aiLevel
      MachineType = aMachineCategory
   End Sub

   Public Sub New(aiLevel As AnalysisNavigationLevel, aMachineCategory As eMachineCategory, aMeasurement As eDataSource)
      NavigationLevel = aiLevel
      MachineType = aMachineCategory
      Measurement = aMeasurement
   End Sub

   Public Sub New(aiLevel As AnalysisNavigationLevel, aMachineCategory As eMachineCategory, aAnalysisKey As String)
      NavigationLevel = aiLevel
      MachineType = aMachineCategory
      AnalysisKey = aAnalysisKey
   End Sub

   Public Sub New(aiLevel As AnalysisNavigationLevel, aMachineCategory As eMachineCategory, aMeasurement As eDataSource, aAnalysisKey As String)
      NavigationLevel = aiLevel
      MachineType = aMachineCategory
      Measurement = aMeasurement
      AnalysisKey = aAnalysisKey
   End Sub

   Public Sub New(aiLevel As AnalysisNavigationLevel, aMachineCategory As eMachineCategory, aMeasurement As eDataSource, aAnalysisKey As String, aSublotsKey As String)
      NavigationLevel = aiLevel
      MachineType = aMachineCategory
      Measurement = aMeasurement
      AnalysisKey = aAnalysisKey
      SublotsKey = aSublotsKey
   End Sub

   ''' <summary>
   ''' All five parts must be equal, and the strings are compared ordinally (case-sensitive).
   ''' Defaults are not wildcards: a key with Measurement None does not match one whose Measurement
   ''' is set. A Nothing argument never matches.
   ''' </summary>
   Public Function Matches(other As AnalysisNavigationKey) As Boolean
      If other Is Nothing Then
         Return False
      End If

      Dim lbIsEqual As Boolean = NavigationLevel = other.NavigationLevel
      lbIsEqual = lbIsEqual AndAlso MachineType = other.MachineType
      lbIsEqual = lbIsEqual AndAlso Measurement = other.Measurement
      lbIsEqual = lbIsEqual AndAlso String.Equals(AnalysisKey, other.AnalysisKey, StringComparison.Ordinal)
      lbIsEqual = lbIsEqual AndAlso String.Equals(SublotsKey, other.SublotsKey, StringComparison.Ordinal)
      Return lbIsEqual
   End Function
End Class

Public NotInheritable Class AnalysisNavigationNode
   Inherits TreeNodeVMBase
   Public ReadOnly Property Tag As AnalysisNavigationKey

   Public Sub New()
      Me.New(New AnalysisNavigationKey())
   End Sub

   Public Sub New(aoTag As AnalysisNavigationKey)
      Me._Tag = aoTag
   End Sub

   ''' <summary>
   ''' A depth-first search in pre-order that checks this node before its children and returns the
   ''' first match found. The result is Nothing when no node in the subtree matches, including when
   ''' aoTag is Nothing.
   ''' </summary>
   Friend Function Find(aoTag As AnalysisNavigationKey) As AnalysisNavigationNode
      Dim loNode As AnalysisNavigationNode = Nothing

      If Me.Tag.Matches(aoTag) Then
         loNode = Me
      Else
         ' Every child is cast to AnalysisNavigationNode by the loop, so the search assumes the
         ' tree is built only from these nodes.
         For Each loChild As AnalysisNavigationNode In Children
            loNode = loChild.Find(aoTag)
            If loNode IsNot Nothing Then
               Exit For
            End If
         Next
      End If

      Return loNode
   End Function
End Class
