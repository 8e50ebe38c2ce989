' Holds parallel arrays of timestamps, pass counts, northings, eastings and temperatures for
' HeatLossCurve.Create. The arrays are either read from a MachineDataView's filtered rows or
' supplied directly. DataLength is the temperature count and stays 0 when there are no
' temperatures, which Create treats as no data.
Imports Norrilia.Readers
Imports LORDATIX
Imports LORDATIX.Units

Public NotInheritable Class HeatLossCurveData

  Public ReadOnly Property DataLength As Integer
  Friend ReadOnly Timestamp() As Int64
  Friend ReadOnly PassCount() As Integer
  Friend ReadOnly Northing() As Double
  Friend ReadOnly Easting() As Double
  Friend ReadOnly Temperatures() As Single
  Friend ReadOnly Property TemperatureUnit As eUnit

  ''' <summary>
  ''' Every array is read through the same filtered index list, so position i refers to the same
  ''' record in each array. An empty filter leaves every array Nothing and DataLength at 0.
  ''' </summary>
  Public Sub New(ByVal aoView As MachineDataView)

    Dim aoIndexes As ArraySegment(Of Integer) = aoView.GetIndex(DataViewIndex.Filtered)

    If (aoIndexes.Count = 0) Then Exit Sub

    'array of "Times"
    Timestamp = aoView.GetDataDateTimeTicks.GetValues(aoIndexes)

    'array of "Pass Count"
    If aoView.MachineCategory = eMachineCategory.Compactor Then
      Me.PassCount = aoView.GetDataInt32(eDataSource.PassCount).GetValues(aoIndexes)
    End If

    Dim oLocations As GeoFramework.ArrayResult
    oLocations = aoView.GetLocations(aoIndexes, Nothing)
    Me.Northing = oLocations.Y
    Me.Easting = oLocations.X

    'Array of "Temperature"
    Dim oData As (Single(), eUnit) = aoView.GetDataSingle(eDataSource.MachineTemp)
    ' Temperatures and their unit are taken only when the source has temperature data. Otherwise
    ' DataLength stays 0 even though times and locations were read.
    If oData.Item1.Length > 0 Then
      Me.Temperatures = oData.Item1.GetValues(aoIndexes)

      Me._TemperatureUnit = oData.Item2
    End If

    If (Me.Temperatures IsNot Nothing) Then
      Me.DataLength = Me.Temperatures.Length
    End If

  End Sub

  ''' <summary>
  ''' Leaves PassCount, Northing and Easting Nothing; the six-argument overload below sets them as
  ''' well.
  ''' </summary>
  Public Sub New(ByVal sourceTimestamps() As Int64, ByVal sourceTemperatures() As Single, ByVal sourceTemperatureUnit As Units.eUnit)
    Me.Timestamp = sourceTimestamps
    Me.Temperatures = sourceTemperatures
    Me._TemperatureUnit = sourceTemperatureUnit
    If (Me.Temperatures IsNot Nothing) Then
      Me.DataLength = Me.Temperatures.Length
    End If
  End Sub

  Public Sub New(ByVal sourceTimestamps() As Int64, ByVal sourceTemperatures() As Single, ByVal sourceTemperatureUnit As Units.eUnit,
                 ByVal sourcePassCount() As Integer, ByVal sourceNorthings() As Double, ByVal sourceEastings() As Double)
    Me.New(sourceTimestamps, sourceTemperatures, sourceTemperatureUnit)
    Me.PassCount = sourcePassCount
    Me.Northing = sourceNorthings
    Me.Easting = sourceEastings

  End Sub

End Class
