' Groups the sublot definitions and the per-coverage, per-data-source analysis results built on
' one MachineDataView, and takes ownership of that view, disposing it when disposed. Analysis
' results are stored and looked up under keys built by CreateAnalysisKey. SetUnitSystem pushes a
' unit change down to every sublot and every analysis.
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Public NotInheritable Class Sublots

  Implements IDisposable

#Region " Fields "

  Private disposedValue As Boolean

#End Region
#Region " Public Properties "

  Public ReadOnly Property Definitions() As ObservableKeyedCollection(Of String, Sublot)

  Public ReadOnly Property Analyses() As Dictionary(Of String, AnalysisResultsCollection)

  Public ReadOnly Property SpatialReference() As SpatialReferenceSystem

  Public ReadOnly Property DataView() As MachineDataView

  Public ReadOnly Property IsEstimated() As Boolean

#End Region
#Region " Constructor "

  Sub New(ByVal aoDataView As MachineDataView, ByVal aIsEstimated As Boolean)
    _Definitions = New LORDATIX.Collections.ObservableKeyedCollection(Of String, Sublot)
    ' Change notifications for Definitions are off from construction.
    Me.Definitions.AllowNotifications = False
    _Analyses = New Dictionary(Of String, AnalysisResultsCollection)

    _DataView = aoDataView
    ' aoDataView must not be Nothing. Its spatial reference is read here once rather than on each
    ' access.
    _SpatialReference = aoDataView.SpatialReference
    _IsEstimated = aIsEstimated
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

  Private Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The view passed to the constructor is disposed here, so callers must not keep using it
        ' afterward.
        Me.DataView?.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

#End Region
#Region " Friend Methods "
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
    For Each loSublot As Sublot In Me.Definitions
      loSublot.SetUnitSystem(aoUnits)
    Next

    For Each loAnalysis As Norrilia.Common.AnalysisResultsCollection In Me.Analyses.Values
      loAnalysis.SetUnitSystem(aoUnits)
    Next

  End Sub

#End Region
#Region " Friend Shared "

  Friend Shared Function CreateAnalysisKey(ByVal aiCoverage As Norrilia.Readers.eCoverageType, _
                                           ByVal aiData As Norrilia.Readers.eDataSource) As String

    ' Format "d" gives each enum's numeric value, so the key is built from the data source number
    ' followed by the coverage number.
    Return Norrilia.Readers.ReaderUtils.CreateKey(aiData.ToString("d"), aiCoverage.ToString("d"))

  End Function

#End Region
#Region " Public Interface "

  Public Function TryGetAnalysis(ByVal aiCoverage As Readers.eCoverageType, _
                                 ByVal aiData As Norrilia.Readers.eDataSource, _
                                 ByRef value As AnalysisResultsCollection) As Boolean

    Dim lKey As String = CreateAnalysisKey(aiCoverage, aiData)

    ' Returns False and sets value to Nothing when no analysis was stored under that key.
    Return Me.Analyses.TryGetValue(lKey, value)

  End Function

#End Region

End Class
