Imports LORDATIX.Units
Imports TELVORIX.PaveIR.PPM.Logging
Imports TELVORIX.PaveIR.PPM.SDK

' The half of the thermal reader that turns a loaded Pave-IR log into the DataFile.
Partial Public NotInheritable Class TelvorixIRReader

    ''' <summary>Major file type given to Pave-IR logs.</summary>
    Private Enum eDataType
        PaveImportCsv = 2
    End Enum

    ''' <summary>
    ''' Callback of ImportData's BeginRead: one recorded position per sample row (its GPS point),
    ''' one data row per spot of the row, then the positions are projected and processed. The result
    ''' goes to moResult; ReadComplete is always set.
    ''' </summary>
    Private Sub Handle_LogfileLoaded(result As LogfileStreamingResult)
        Try
            If result.IsError Then
                moResult.Result = If(TypeOf result.Error Is LogfileCurruptedException, eFileImportResult.InvalidFile, eFileImportResult.ReadError)
                moResult.Exception = result.Error
                Return
            End If
            Dim loLog As ILogfile = result.Logfile
            Dim loRows As List(Of ISampleRow) = DirectCast(loLog, ILogfileData).Data
            Dim liSpots As Integer = 0
            For Each loRow As ISampleRow In loRows
                If loRow.Spots IsNot Nothing Then liSpots = Math.Max(liSpots, loRow.Spots.Length)
            Next
            Dim loData As New DataStorage(loRows.Count, liSpots)
            Dim loOff = If(TryCast(loLog, ILogfileV5)?.SensorsOffMat, New List(Of ISensorOffMat))
            For Each loRow As ISampleRow In loRows
                ' What the log leaves out is no data: readings of -100 °C and below (failed sensors,
                ' as in its own minimum) and the sensors it lists as switched off.
                Dim laSpots = If(loRow.Spots, Array.Empty(Of ISampleSpot)()).Where(Function(s) s.IRValue > -100 AndAlso Not loOff.Any(Function(o) o.Index = s.Index)).ToArray()
                moResult.NumDataFound += laSpots.Length
                ' Rows without a GPS fix (0 on either axis, as in ParseHeaders_LogfileLoaded) cannot be placed.
                If loRow.GPSLatitude = 0 OrElse loRow.GPSLongitude = 0 OrElse laSpots.Length = 0 Then Continue For
                Dim liOriginal As Integer = loData.Latitude.Count
                loData.Latitude.Add(loRow.GPSLatitude)
                loData.Longitude.Add(loRow.GPSLongitude)
                For Each loSpot As ISampleSpot In laSpots
                    loData.Timestamp.Add(loRow.UtcDateTime.Ticks)
                    loData.Temperature.Add(loSpot.IRValue)
                    loData.Speed.Add(CSng(loRow.Speed))
                    loData.SensorIndex.Add(CByte(loSpot.Index))
                    loData.OriginalIndex.Add(liOriginal)
                Next
            Next
            If loData.Latitude.Count = 0 Then
                moResult.Result = eFileImportResult.NoData
                Return
            End If

            ' Rows of one spot index are kept together, the order CreateSensorPositions expects.
            Dim laOrder() As Integer = Enumerable.Range(0, loData.Timestamp.Count).OrderBy(Function(i) loData.SensorIndex(i)).ThenBy(Function(i) loData.OriginalIndex(i)).ToArray()
            Dim loV4 As ILogfileV4 = TryCast(loLog, ILogfileV4)
            Dim loV6 As LogfileV6 = TryCast(loLog, LogfileV6)
            With moResult.File
                .OriginalHeaders.SetValue(ReadHeaders(loLog))
                .MaxSensorCount.SetValue(liSpots)
                If loV6 IsNot Nothing Then
                    .SampleWidth.SetValue(CSng(loV6.ReadProjectSettings().SpotSpace), eUnit.Meter)
                ElseIf loV4 IsNot Nothing Then
                    .SampleWidth.SetValue(CSng(loV4.SensorDistance), eUnit.Meter)
                End If
                ' The sample distance is given in cm.
                If loV4 IsNot Nothing AndAlso loV4.SampleRate > 0 Then .SampleLength.SetValue(CSng(loV4.SampleRate / 100.0), eUnit.Meter)
                .Timestamp.SetValues(laOrder.Select(Function(i) loData.Timestamp(i)).ToArray())
                .SurfaceTemperature.SetValues(laOrder.Select(Function(i) loData.Temperature(i)).ToArray(), eUnit.Celsius)
                ' The logs give speeds in m/s; the text logs give none, so theirs is derived from the positions.
                If Not TypeOf loLog Is LogfileV4Text Then .Speed.SetValues(laOrder.Select(Function(i) loData.Speed(i)).ToArray(), eUnit.MetersPerSecond)
                .SensorIndex.SetValues(laOrder.Select(Function(i) loData.SensorIndex(i)).ToArray())
                .OriginalIndex.SetValues(laOrder.Select(Function(i) loData.OriginalIndex(i)).ToArray())
            End With
            If Not ProcessCoordinates(loData.Longitude, loData.Latitude, moResult.File.RecordedEasting, moResult.File.RecordedNorthing, moInit, moResult.File) Then
                moResult.Result = eFileImportResult.CoordinateProcessingFailed
            ElseIf Process(moResult.File) Then
                moResult.NumImported = moResult.File.Timestamp.Length
                moResult.Result = eFileImportResult.Success
            Else
                moResult.Result = eFileImportResult.Failed
            End If
        Catch ex As Exception
            moResult.Result = eFileImportResult.Failed
            moResult.Exception = ex
        Finally
            ReadComplete.Set()
        End Try
    End Sub

End Class
