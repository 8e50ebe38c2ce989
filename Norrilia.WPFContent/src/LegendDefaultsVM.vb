' View model that stages replacement data legends for a project, one collection per machine
' category, until UpdateModel copies them into the matching machine projects. ImportLegends and
' LegendsHardReset fill the staging dictionary and then mark the model Changed. The two save
' methods instead write the project's own legends and ignore anything staged.
Imports System.IO
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX.UI.Win
Imports Norrilia
Imports Norrilia.Common
Imports Norrilia.Readers
Public NotInheritable Class LegendDefaultsVM
    Inherits ViewModelBase2

    Private ReadOnly Property ProjectModel() As Project

    ''' <summary>
    ''' Changed only ever moves from False to True, and only inside CheckForChanges.
    ''' </summary>
    Public Property Changed() As Boolean
        Get
            Return Me.mChanged
        End Get
        Private Set(ByVal value As Boolean)
            Me.Set(Of Boolean)(Me.mChanged, value, "Changed")
        End Set
    End Property
    Private mChanged As Boolean

    ''' <summary>
    ''' Staged legends keyed by category, owned by this view model rather than the project; empty
    ''' until an import or reset succeeds.
    ''' </summary>
    Private ReadOnly Property Legends() As Dictionary(Of eMachineCategory, DataLegendCollection)

    Public Sub New(ByVal aoProject As Project)
        MyBase.Ready = False
        Me._ProjectModel = aoProject
        Me._Legends = New Dictionary(Of eMachineCategory, DataLegendCollection)
        MyBase.Ready = True
    End Sub

    ''' <summary>
    ''' Does nothing while Ready is False; otherwise it sets Changed once any legends are staged and
    ''' never clears it.
    ''' </summary>
    Private Sub CheckForChanges()
        If MyBase.Ready Then
            If Not Me.Changed Then
                Me.Changed = (Me.Legends.Count > 0)
            End If
        End If
    End Sub

    Public Sub UpdateModel()
        Dim loLegendCollection As DataLegendCollection = Nothing
        For Each mp In Me.ProjectModel.MachineProjects
            ' Machine projects whose category has no staged collection keep their current legends,
            ' so with nothing staged no legends change.
            If Me.Legends.TryGetValue(mp.Category, loLegendCollection) Then
                mp.DataLegends.Read(loLegendCollection)
            End If
        Next
        ' Re-applies the project's current metric setting and location unit after the legends have
        ' been read.
        Me.ProjectModel.SetUnitSystem(Me.ProjectModel.CurrentUnits.UsingMetric, Me.ProjectModel.CurrentUnits.LocationUnit)
    End Sub

    Friend Sub SaveLegendsAsDefault()
        Dim lsLegendsFileName As String = Path.Combine(Workspace.LocalAppDataPath, "Legends.xml")
        Me.ProjectModel.SaveLegends(lsLegendsFileName)
    End Sub

    Friend Sub SaveLegendsToFile(ByVal asTargetFile As String)
        Me.ProjectModel.SaveLegends(asTargetFile)
    End Sub

    Friend Function ImportLegends(ByVal asSourceFile As String) As Boolean
        Dim lbResult As Boolean

        Dim loLegendCollections As New Dictionary(Of eMachineCategory, DataLegendCollection)
        Dim loLegends As DataLegendCollection
        Dim leCategory As eMachineCategory

        ' Every category loads from the same file, and the first failure stops the loop before
        ' anything is committed, so staged legends change only when all categories load. Distinct
        ' keeps enum members that share a value from making Add throw. An enum with no members
        ' would leave lbResult False.
        For Each leCategory In [Enum].GetValues(GetType(eMachineCategory)).Cast(Of eMachineCategory)().Distinct()
            loLegends = New DataLegendCollection(leCategory)
            lbResult = loLegends.LoadFromFile(asSourceFile)
            If Not lbResult Then Exit For
            loLegendCollections.Add(leCategory, loLegends)
        Next

        If lbResult Then
            Me.Legends.Clear()
            For Each loItem In loLegendCollections
                Me.Legends.Add(loItem.Key, loItem.Value)
            Next
            Me.CheckForChanges()
        End If

        Return lbResult
    End Function

    ''' <summary>
    ''' Covers only categories present in the project, unlike ImportLegends. A category shared by
    ''' two machine projects gets a single collection.
    ''' </summary>
    Friend Sub LegendsHardReset()
        Dim loLegendCollections As New Dictionary(Of eMachineCategory, DataLegendCollection)
        Dim loLegends As DataLegendCollection
        For Each mp In Me.ProjectModel.MachineProjects
            ' Freshly constructed collections are staged; nothing is loaded from a file here.
            loLegends = New DataLegendCollection(mp.Category)
            loLegendCollections(mp.Category) = loLegends
        Next

        Me.Legends.Clear()
        For Each loItem In loLegendCollections
            Me.Legends.Add(loItem.Key, loItem.Value)
        Next
        Me.CheckForChanges()
    End Sub

End Class
