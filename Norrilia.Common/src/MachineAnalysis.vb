' Holds one machine's analysis results: an overall results collection and a string-keyed
' dictionary of sublot entries, tied to the filter group key passed in and to a fresh key from the
' reader utilities. SetUnitSystem pushes one unit system into every overall result and every
' sublot. The Has... checks scan the sublots for one particular analysis and report whether any
' result carries coverage, differentials or a transverse semivariogram. Dispose disposes each
' sublot and empties both collections, so afterwards every Has... check returns False.
Option Explicit On
Option Strict On

Imports Norrilia.Readers
Imports LORDATIX
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Public NotInheritable Class MachineAnalysis
  Implements IDisposable
  ''' <summary>
  ''' Set at the end of the first Dispose call, so later calls skip all clearing and disposal.
  ''' </summary>
  Private disposedValue As Boolean

#Region "Properties"
  Public ReadOnly Property Key As String
  Public ReadOnly Property SourceFilterGroupKey As String

  Public ReadOnly Property OverallResults As AnalysisResultsCollection ' Subset A
  Public ReadOnly Property Sublots As Dictionary(Of String, Sublots) ' Subset B

  Private mModifiedFilterGroup As CombinedFilterGroup
  Public Property ModifiedFilterGroup As CombinedFilterGroup
    Get
      Return mModifiedFilterGroup
    End Get
    Friend Set(value As CombinedFilterGroup)
      mModifiedFilterGroup = value
    End Set
  End Property
#End Region

#Region "Constructor"
  Public Sub New(aFilterGroupKey As String)
    Key = Readers.ReaderUtils.CreateKey
    SourceFilterGroupKey = aFilterGroupKey
    ' Only the constructor assigns these read-only backing fields; elsewhere in this class the
    ' collections are cleared but never replaced, so callers can hold on to them.
    _OverallResults = New AnalysisResultsCollection
    _Sublots = New Dictionary(Of String, Sublots)
  End Sub
#End Region

#Region "Called Methods"
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
  ''' <summary>
  ''' This class has no finalizer, so this is only reached with disposing = True; the flag is still
  ''' set even when disposing is False.
  ''' </summary>
  Private Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        OverallResults.Clear()

        ' Each sublot is disposed before the dictionary is cleared, because after Clear this
        ' object has no way left to reach them.
        For Each oSublot In Sublots.Values
          oSublot.Dispose()
        Next

        Sublots.Clear()
      End If
    End If
    disposedValue = True
  End Sub

  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    For Each o In OverallResults
      o.SetUnitSystem(aoUnits)
    Next

    For Each o In Sublots.Values
      o.SetUnitSystem(aoUnits)
    Next
  End Sub

  ''' <summary>
  ''' Sublots without a CoveragePoly/Calculated analysis are skipped. The loop stops at the first
  ''' sublot whose results include one with a non-empty Coverage. With no sublots, state keeps its
  ''' default of False.
  ''' </summary>
  Public Function HasCoverageResults() As Boolean
    Dim state As Boolean
    For Each oSublots In Sublots.Values
      Dim oSublotAnalysisResults As AnalysisResultsCollection = Nothing
      If oSublots.TryGetAnalysis(eCoverageType.CoveragePoly, eDataSource.Calculated, oSublotAnalysisResults) Then
        If oSublotAnalysisResults.Any(Function(item) item.Coverage.Any) Then
          state = True : Exit For
        End If
      End If
    Next
    Return state
  End Function
  ''' <summary>
  ''' This looks up the paver's sublot results (PaverCoverage, ThermalProfileIndex) that the lift, data lot and sublot reports read. A non-Nothing Differentials on any result is
  ''' enough.
  ''' </summary>
  Public Function HasDrsResults() As Boolean
    ' Stays False unless some sublot both holds the analysis and has a matching result. This is
    ' the same lookup HasTsiResults makes; only the member tested on each result differs.
    Dim state As Boolean
    For Each oSublots In Sublots.Values
      Dim oSublotAnalysisResults As AnalysisResultsCollection = Nothing
      If oSublots.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, oSublotAnalysisResults) Then
        If oSublotAnalysisResults.Any(Function(item) item.Differentials IsNot Nothing) Then
          state = True : Exit For
        End If
      End If
    Next
    Return state
  End Function
  ''' <summary>
  ''' This looks up the paver's sublot results (PaverCoverage, ThermalProfileIndex) that the lift, data lot and sublot reports read. A non-Nothing TransverseSemivariogram on any
  ''' result is enough.
  ''' </summary>
  Public Function HasTsiResults() As Boolean
    Dim state As Boolean
    For Each oSublots In Sublots.Values
      Dim oSublotAnalysisResults As AnalysisResultsCollection = Nothing
      If oSublots.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, oSublotAnalysisResults) Then
        If oSublotAnalysisResults.Any(Function(item) item.TransverseSemivariogram IsNot Nothing) Then
          state = True : Exit For
        End If
      End If
    Next
    Return state
  End Function
#End Region

End Class
