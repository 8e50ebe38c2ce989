' Turns a raw machine data file into a derived "all passes" file. Each record's left-to-right line
' is swept forward across a square grid, the cells it crosses are collected, and each cell yields
' one output point per separate visit. CreatePasses drives the work: it calls RawDataToAllPasses,
' which uses TestFunction for each shifted line and sorts the resulting Grid entries by cell and
' then by record index. The chosen record indices are then used to copy timestamps, measurements
' and per-record values from the raw file into the new file. The new file is sorted, written and
' returned, or Nothing is returned on any failure.
Imports Microsoft.Extensions.Logging
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Geometry
Imports LORDATIX.Properties

Public NotInheritable Class FileProcessor
  Private ReadOnly _logger As ILogger(Of FileProcessor)

  Public Sub New(aLogger As ILogger(Of FileProcessor))
    _logger = aLogger
  End Sub


  Public Function CreatePasses(aoRawDataFile As DataFile, asProcessedFilesPath As String) As DataFile
    If aoRawDataFile Is Nothing Then Throw New ArgumentNullException(NameOf(aoRawDataFile))

    ' Both cell sides are 0.3048 m. Only the first sets the grid spacing; the second is used only
    ' as the stored sample length.
    Dim lafSize As Double() = New Double() {0.3048, 0.3048}

    Dim loPassFile As DataFile = Nothing

    Dim loX As New FixedList(Of Double)
    Dim loY As New FixedList(Of Double)
    Dim loIndex As New FixedList(Of Int32)

    ' A raw file with no timestamps produces no pass file.
    If aoRawDataFile.Timestamp.Length <= 0 Then Return Nothing

    Try
      ' Fills the three parallel lists with a cell-centre position and a source record index for
      ' each output point. False means no cells were found.
      If RawDataToAllPasses(aoRawDataFile, lafSize(0), loX, loY, loIndex) Then
        loPassFile = New DataFile(asProcessedFilesPath)
        loPassFile.Derived.SetValue(True)
        loPassFile.MachineCategory.SetValue(aoRawDataFile.MachineCategory.GetValue())
        loPassFile.SpatialReference = aoRawDataFile.SpatialReference
        loPassFile.Name.SetValue(Languages.Strings.AllPasses)
        loPassFile.CoverageType.SetValue(eCoverageType.Passes)
        loPassFile.SampleWidth.SetValue(CSng(lafSize(0)), Units.eUnit.Meter)
        loPassFile.SampleLength.SetValue(CSng(lafSize(1)), Units.eUnit.Meter)

        loPassFile.Easting.SetUnit(Units.eUnit.Meter, False)
        loPassFile.Easting.SetValues(loX.AsSegment)
        loPassFile.Northing.SetUnit(Units.eUnit.Meter, False)
        loPassFile.Northing.SetValues(loY.AsSegment)
        ' The index list maps each output point to its source record, so every array gathered with
        ' it below stays aligned with Easting and Northing.
        Dim laiSource As ArraySegment(Of Integer) = loIndex.AsSegment
        loPassFile.Timestamp.SetValues(aoRawDataFile.Timestamp.GetValuesAsTicks(laiSource))
        ' For each measurement slot in the new file, the same data source is read from the raw
        ' file. Only Int32 and Single arrays are copied.
        For Each loMeasurement As KeyValuePair(Of eDataSource, ArrayPropertyBase) In loPassFile.Measurements
          If loMeasurement.Value.DataType = eDataType.DTInt32Array Then
            Dim loSource As TGInt32Array = aoRawDataFile.DataSourceAsInt32(loMeasurement.Key)
            DirectCast(loMeasurement.Value, TGInt32Array).SetValues(loSource.GetValues(laiSource))
          ElseIf loMeasurement.Value.DataType = eDataType.DTSingleArray Then
            Dim loSource As TGSingleArray = aoRawDataFile.DataSourceAsSingle(loMeasurement.Key)
            Dim loDestination As TGSingleArray = DirectCast(loMeasurement.Value, TGSingleArray)
            ' When the source has units, the destination takes the source's unit information if it
            ' has none yet, and values are passed with the source unit ID.
            If loSource.NumericInfo.HasUnits Then
              If Not loDestination.NumericInfo.HasUnits Then
                loDestination.NumericInfo.InitializeUnits(loSource.NumericInfo)
              End If
              loDestination.SetValues(loSource.GetValues(laiSource), loSource.NumericInfo.Unit.ID)
            Else
              loDestination.SetValues(loSource.GetValues(laiSource))
            End If
          End If
        Next
        loPassFile.CompactionMode.SetValues(aoRawDataFile.CompactionMode.GetValues(laiSource))
        loPassFile.FileID.SetValues(aoRawDataFile.FileID.GetValues(laiSource))
        loPassFile.DesignName.SetValues(aoRawDataFile.DesignName.GetValues(laiSource))
        loPassFile.MachineID.SetValues(aoRawDataFile.MachineID.GetValues(laiSource))
        loPassFile.RollerDirection.SetValues(aoRawDataFile.RollerDirection.GetValues(laiSource))

        ' At this point the output points are in cell order, not record order; sorting runs only
        ' after every array has been filled.
        loPassFile.Sort()

        ' If the write fails, the file is disposed and the method falls through to return Nothing.
        If loPassFile.Write() Then
          Return loPassFile
        Else
          loPassFile.Dispose()
          loPassFile = Nothing
        End If
      End If
    Catch ex As Exception
      ' Any exception is logged with an empty message and the partly built file is disposed; the
      ' caller only sees Nothing.
      _logger.LogError(ex, "")
      loPassFile?.Dispose()
    End Try

    Return Nothing
  End Function


#Region "All Passes FileProcessing"

  Private Shared Function RawDataToAllPasses(aDataFile As DataFile, afGridLength As Double,
                                             aoX As FixedList(Of Double), aoY As FixedList(Of Double),
                                             aoIndex As FixedList(Of Int32)) As Boolean
    ' Two-point line holding the current record's left and right positions, shifted in place for
    ' each step.
    Dim lpoLine(1) As PointD

    Dim ldHalfGridLength As Double = afGridLength * 0.5
    Dim llTimestamp As Int64() = aDataFile.Timestamp.GetValuesAsTicks
    Dim lafHeading As Single() = aDataFile.Heading.GetValues
    Dim ladX As Double() = aDataFile.LeftX.GetValues
    Dim ladY As Double() = aDataFile.LeftY.GetValues
    Dim ladX2 As Double() = aDataFile.RightX.GetValues
    Dim ladY2 As Double() = aDataFile.RightY.GetValues
    ' Initial capacity is records × ceil(2 / cell length); with 0.3048 m cells that is 7 entries
    ' per record.
    Dim loGrids As New List(Of Grid)(llTimestamp.Length * CInt(Math.Ceiling(2 / afGridLength)))

    Dim loColumn As New List(Of Grid)

    'Because the rectangles are 4 rotated squares, their longest direct is a dialog of √2
    'This is done because test function works with square grids, not rectangular grids
    Dim ldDialog As Double = 1.414213562 * afGridLength / 2
    For i As Integer = 0 To llTimestamp.Length - 1
      ' Math.Cos and Math.Sin take radians, so the heading is used as radians, and the offset
      ' moves the line along it.
      Dim ldOffsetX As Double = Math.Cos(lafHeading(i)) * ldDialog
      Dim ldOffsetY As Double = Math.Sin(lafHeading(i)) * ldDialog

      ' The column list holds only this record's cells, so TestFunction's duplicate check is per
      ' record.
      loColumn.Clear()
      lpoLine(0).X = ladX(i)
      lpoLine(0).Y = ladY(i)
      lpoLine(1).X = ladX2(i)
      lpoLine(1).Y = ladY2(i)
      TestFunction(lpoLine(0), lpoLine(1), afGridLength, ldHalfGridLength, i, loColumn)

      ' The line is tested at its recorded position plus four steps forward, five positions in
      ' all, reaching 4 × 0.2155 ≈ 0.86 m ahead with 0.3048 m cells.
      For c As Integer = 1 To 4
        lpoLine(0).X += ldOffsetX
        lpoLine(0).Y += ldOffsetY
        lpoLine(1).X += ldOffsetX
        lpoLine(1).Y += ldOffsetY
        TestFunction(lpoLine(0), lpoLine(1), afGridLength, ldHalfGridLength, i, loColumn)
      Next

      loGrids.AddRange(loColumn)
    Next

    Dim lX As Int32
    Dim lY As Int32
    Dim ldOutX As Double
    Dim ldOutY As Double


    ' With no cells at all, the method returns False and no output lists are filled.
    If loGrids.Count > 0 Then
      Dim liLast As Int32 = 0
      Dim liCurrent As Int32 = 0
      Dim liIndex As Int32
      ' Sorting groups each cell's entries together in ascending record index, which the loop
      ' below depends on.
      loGrids.Sort()

      aoX.Resize(loGrids.Count)
      aoY.Resize(loGrids.Count)
      aoIndex.Resize(loGrids.Count)

      ' liLast marks the entry that last emitted a point for the current cell, and liCurrent scans
      ' forward. A cell's first entry always emits a point. A later entry emits again only when it
      ' is more than 50,000,000 ticks after the last emitted one. For example, entries at t,
      ' t+10,000,000 and t+60,000,000 emit at t and t+60,000,000.
      Do
        If liCurrent = liLast Then
          lX = loGrids.Item(liCurrent).X
          lY = loGrids.Item(liCurrent).Y
          liIndex = loGrids.Item(liCurrent).Index
          ' Converts the cell index to the cell centre; for example, index 10 with 0.3048 m cells
          ' gives 10 × 0.3048 + 0.1524 = 3.2004.
          ldOutX = lX * afGridLength + ldHalfGridLength
          ldOutY = lY * afGridLength + ldHalfGridLength

          aoX.Add(ldOutX)
          aoY.Add(ldOutY)
          aoIndex.Add(liIndex)

          liCurrent += 1
        ElseIf lX = loGrids.Item(liCurrent).X AndAlso
               lY = loGrids.Item(liCurrent).Y Then
          liIndex = loGrids.Item(liCurrent).Index
          If (llTimestamp(liIndex) - llTimestamp(loGrids.Item(liLast).Index)) > 50000000 Then
            aoX.Add(ldOutX)
            aoY.Add(ldOutY)
            aoIndex.Add(liIndex)
            liLast = liCurrent
          End If
          liCurrent += 1
        Else
          ' On reaching a new cell, liLast moves there without advancing liCurrent, so the next
          ' pass takes the first branch and emits that cell.
          liLast = liCurrent
        End If
      Loop Until liCurrent = loGrids.Count

      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Adds every cell in which the segment runs at least afMinLength (half a cell here) to aoGrids,
  ''' unless that cell is already listed.
  ''' </summary>
  Private Shared Sub TestFunction(aoLineStart As PointD, aoLineStop As PointD,
                                  afGridLength As Double, afMinLength As Double,
                                  aiOriginalIndex As Int32, aoGrids As List(Of Grid))
    Dim loGrid As RectangleD

    Dim liStartX As Int32
    Dim liStopX As Int32
    If aoLineStart.X < aoLineStop.X Then
      ' The floor of the smaller end and the ceiling of the larger one bound the cell range; for
      ' example, X from 0.5 to 1.0 with 0.3048 cells scans indices 1 to 4.
      liStartX = CInt(Math.Floor(aoLineStart.X / afGridLength))
      liStopX = CInt(Math.Ceiling(aoLineStop.X / afGridLength))
    Else
      liStartX = CInt(Math.Floor(aoLineStop.X / afGridLength))
      liStopX = CInt(Math.Ceiling(aoLineStart.X / afGridLength))
    End If

    Dim liStartY As Int32
    Dim liStopY As Int32
    If aoLineStart.Y < aoLineStop.Y Then
      liStartY = CInt(Math.Floor(aoLineStart.Y / afGridLength))
      liStopY = CInt(Math.Ceiling(aoLineStop.Y / afGridLength))
    Else
      liStartY = CInt(Math.Floor(aoLineStop.Y / afGridLength))
      liStopY = CInt(Math.Ceiling(aoLineStart.Y / afGridLength))
    End If

    For j As Integer = liStartX To liStopX
      loGrid.Left = j * afGridLength
      loGrid.Right = loGrid.Left + afGridLength

      For k As Integer = liStartY To liStopY
        loGrid.Bottom = k * afGridLength
        loGrid.Top = loGrid.Bottom + afGridLength

        Dim ldLength As Double = Geometry.CohenSutherland.IntersectionLength(loGrid, aoLineStart, aoLineStop)
        ' Written as Not (<), so a length exactly equal to afMinLength still counts.
        If Not (ldLength < afMinLength) Then
          Dim lbExisting As Boolean = False
          ' A linear search keeps each cell once per record, even when several of the five shifted
          ' lines hit it.
          For Each existingGrid As Grid In aoGrids
            If existingGrid.X = j AndAlso existingGrid.Y = k Then
              lbExisting = True
              Exit For
            End If
          Next
          If Not lbExisting Then
            aoGrids.Add(New Grid(j, k, aiOriginalIndex))
          End If
        End If
      Next
    Next
  End Sub

#End Region

End Class

''' <summary>
''' A grid cell index paired with the raw record index that produced it.
''' </summary>
Friend NotInheritable Class Grid
  Implements IComparable(Of Grid)
  Public ReadOnly X As Int32
  Public ReadOnly Y As Int32
  Public ReadOnly Index As Int32

  Friend Sub New(aiX As Int32, aiY As Int32, aiIndex As Int32)
    X = aiX
    Y = aiY
    Index = aiIndex
  End Sub

  ''' <summary>
  ''' Orders by X, then Y, then Index, all ascending. other must not be Nothing, because its fields
  ''' are read directly.
  ''' </summary>
  Public Function CompareTo(other As Grid) As Integer Implements IComparable(Of Grid).CompareTo
    If Me.X = other.X Then
      If Me.Y = other.Y Then
        If Me.Index < other.Index Then
          Return -1
        ElseIf Me.Index > other.Index Then
          Return +1
        Else
          Return 0
        End If
      Else
        If Me.Y < other.Y Then
          Return -1
        Else
          Return +1
        End If
      End If
    Else
      If Me.X < other.X Then
        Return -1
      Else
        Return +1
      End If
    End If
  End Function
End Class

''' <summary>
''' Pairs an index with a unit; the one-argument constructor leaves Unit at the enum's default.
''' </summary>
Friend NotInheritable Class ColumnInfo
  Friend Index As Int32
  Friend Unit As Units.eUnit

  Friend Sub New(aiIndex As Int32)
    Index = aiIndex
  End Sub

  Friend Sub New(aiIndex As Int32, aiUnit As Units.eUnit)
    Index = aiIndex
    Unit = aiUnit
  End Sub
End Class
