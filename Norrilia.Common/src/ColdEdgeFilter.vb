Imports LORDATIX.Properties
Imports Norrilia.Readers
Imports System.Xml.XPath
Imports System.Xml
Imports LORDATIX.Collections
Imports LORDATIX.Units
Imports Norrilia.Languages

Public NotInheritable Class ColdEdgeFilter
    Inherits FilterBase
#Region "Enumerations"
    Private Enum eProperty
        Name = 1
        Method = 2
        Variable = 3
        IsApplicable = 5
    End Enum
#End Region

#Region "Constructors"
    Public Sub New()
        Properties.Add(eProperty.Name, "Name", eDataType.TGString)
        Properties.Add(New ColdEdgeFilterMethod(eProperty.Method, "Method"))
        Properties.Add(New FilterVariable(eProperty.Variable, "Variable"))
        Properties.Add(eProperty.IsApplicable, "IsApplicable", eDataType.TGBoolean)
        'Temporarily disable events
        Properties.AllowNotifications = False
        Name.SetValue(Strings.ColdEdgeFilter)
        Method.SetValue(eColdEdgeFilterMethod.None)
        Variable.SetValue(eFilterVariable.ColdEdgeAndBracket)
        IsApplicable.SetValue(True)
        MyBase.IsValid = True
        'Re-enable events
        Properties.AllowNotifications = True
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name() As TGString
        Get
            Return (Me.Properties.ItemAsString(eProperty.Name))
        End Get
    End Property

    Public ReadOnly Property Method() As ColdEdgeFilterMethod
        Get
            Return (Properties.ItemAs(Of ColdEdgeFilterMethod)(eProperty.Method))
        End Get
    End Property

    Public Overrides ReadOnly Property Variable() As FilterVariable
        Get
            Return (Properties.ItemAs(Of FilterVariable)(eProperty.Variable))
        End Get
    End Property

    Public Overrides ReadOnly Property IsApplicable() As TGBoolean
        Get
            Return (Properties.ItemAsBoolean(eProperty.IsApplicable))
        End Get
    End Property

    Public Overrides ReadOnly Property IsConfigured As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsSelected() As TGBoolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

#End Region

#Region "Functions"

    Friend Overrides Function Copy(abUseNewKeys As Boolean) As FilterBase
        Dim loCopy As New ColdEdgeFilter
        Me.CopyTo(loCopy, abUseNewKeys)
        Return (loCopy)
    End Function

    Friend Overrides Sub Read(aoXML As XPathNavigator,
                              abCreateNewKey As Boolean)
        ' With a new key, the Key attribute is ignored. Otherwise it must exist, because
        ' SelectSingleNode returns Nothing when it is missing.
        If (abCreateNewKey = True) Then
            MyBase.Key = ReaderUtils.CreateKey()
        Else
            MyBase.Key = aoXML.SelectSingleNode("@Key").Value
        End If
        PropertiesXmlReader.LoadData(Me.Properties, aoXML)
    End Sub

    Friend Overrides Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteStartElement("ColdEdgeFilter")
        ' Read does not check this Version value.
        aoWriter.WriteAttributeString("Version", "1")
        aoWriter.WriteAttributeString("Key", Me.Key)
        PropertiesXmlWriter.Write(Me.Properties, aoWriter)
        aoWriter.WriteEndElement() 'Filter
    End Sub

    Friend Overrides Function Filter(ByVal aoView As MachineDataView,
                                     ByVal aoMatchedIndexes As FixedList(Of Integer),
                                     ByVal aoFilterInputs As FilterInputs) As Boolean

        Dim loMatchedRows As FixedList(Of Integer)
        Dim lbResult As Boolean
        Dim loImportedFile As ImportedFile = Nothing
        Dim lbTrue As Object = Nothing
        Dim lsIsFiltered As String

        If (aoView Is Nothing) Then
            Throw (New ArgumentNullException(paramName:="aoView"))
        End If

        If (aoMatchedIndexes Is Nothing) Then
            Throw (New ArgumentNullException(paramName:="aoMatchedIndexes"))
        End If

        If (aoFilterInputs Is Nothing) Then
            Throw (New ArgumentNullException(paramName:="aoFilterInputs"))
        End If

        'see LinearVarianceFilter.filter for a comment about a potential bug here
        'in this (and the comment is probably in LinearVarianceFilter.Methods as well)
        lsIsFiltered = "IsFiltered"
        ' A cached IsFiltered of True skips this filter and leaves the matches untouched.
        If (aoFilterInputs.StateCache.TryGetValue(lsIsFiltered, lbTrue) = True) Then
            lbResult = CBool(lbTrue)
        End If

        If (lbResult = True) Then
            Return (lbResult)
        End If

        ' With Method None, the matches pass through unchanged.
        If (Me.Method.GetValue() = eColdEdgeFilterMethod.None) OrElse
           (aoMatchedIndexes.Count = 0) Then
            Return (True) 'return true because there is nothing to filter...
        End If

        If (Me.Method.GetValue() = eColdEdgeFilterMethod.Slope1) Then
            Dim laTemperature() As Single = aoView.GetDataSingle(eDataSource.Temperature,
                                                                 eUnit.Celsius)

            Dim liRowIDs() As Integer = aoView.RowIDs.GetValues()
            Dim lbaSensorIDs() As Byte = aoView.GetDataBytes(eDataSource.SensorID)
            Dim laCanNetworkIDs() As Integer = aoView.GetDataInt32(eDataSource.CANNetworkID)

            'build a lookup table to determine the files involved by looking
            'at each index in the aoMatchedIndexes and grabbing its file ID
            'and then tracking how many had something
            Dim loFileHash As New HashSet(Of Integer)(aoFilterInputs.FileLUT.Count)
            Dim liCurrentFile As Integer = -1

            ' A file is added only when the ID changes from the previous row. After the loop,
            ' liCurrentFile holds the last file seen, which is the only one when the set has
            ' one entry.
            For Each liRowIdx As Integer In aoMatchedIndexes.AsSegment
                If (liCurrentFile <> laCanNetworkIDs(liRowIdx)) Then
                    liCurrentFile = laCanNetworkIDs(liRowIdx)
                    Call loFileHash.Add(liCurrentFile)
                End If
            Next

            ' Passes mark NaNs in this copy. laTemperature itself is only read.
            Dim laNewMask(laTemperature.Length - 1) As Single

            If (loFileHash.Count = 1) Then
                If (aoFilterInputs.ImportedFiles.TryGetValue(aoFilterInputs.FileLUT(liCurrentFile), loImportedFile) = True) Then
                    ' The range is taken from the original temperatures, so both passes use
                    ' the same outer thirds.
                    Dim loRange As (Byte, Byte) = GetSensorRange(lbaSensorIDs,
                                                                 laTemperature,
                                                                 aoMatchedIndexes)

                    Dim lfSampleWidth As Single = loImportedFile.SampleWidth.GetValue(eUnit.Millimeters)
                    Dim liSensorCount As Integer = loImportedFile.SensorCount.GetValue()

                    Call laTemperature.CopyTo(laNewMask,
                                              0)

                    Call BarRemoval(aoView:=aoView,
                                    aoTargetMatches:=aoMatchedIndexes,
                                    afAllTemperatures:=laNewMask,
                                    aiAllSensorIDs:=lbaSensorIDs,
                                    aiAllRowIds:=liRowIDs,
                                    aiMinSensorID:=loRange.Item1,
                                    aiMaxSensorID:=loRange.Item2,
                                    aSensorCount:=liSensorCount,
                                    aSampleWidth:=lfSampleWidth)


                    ' Recopying discards BarRemoval's NaN marks. Its effect reaches EdgeFilter
                    ' only through the shortened match list.
                    Call laTemperature.CopyTo(laNewMask,
                                              0)

                    lbResult = EdgeFilter(aoView:=aoView,
                                          aoTargetMatches:=aoMatchedIndexes,
                                          aSensorCount:=liSensorCount,
                                          aSampleWidth:=lfSampleWidth,
                                          afAllTemperatures:=laNewMask,
                                          aiAllSensorIDs:=lbaSensorIDs,
                                          aiAllRowIds:=liRowIDs,
                                          aiMinSensorID:=loRange.Item1,
                                          aiMaxSensorID:=loRange.Item2)
                Else
                    ' The file has no ImportedFile entry, so every match is dropped and False
                    ' is returned.
                    aoMatchedIndexes.Clear()
                End If
            Else
                'the row ids, sensor ids, filee ids, and other stuff are
                'still valid for the entire array so all we have to do
                'copy over the old array into a new buffer and clear
                'out the values for the filter deals with a single file
                'and then set it to NaN when its complete. based on
                'a master array, a per file array will be created with
                'all of the sensors that match the requirement of the
                'filter
                Dim laOrigMatchArray() As Integer = aoMatchedIndexes.ToArray()
                ' Results are appended back per file below. Rows of a file with no
                ' ImportedFile entry are never re-added.
                Call aoMatchedIndexes.Clear()
                ' Sized to hold every original match, so any one file's rows fit.
                loMatchedRows = New FixedList(Of Integer)(laOrigMatchArray.Length)

                For Each liFileID As Integer In loFileHash
                    If (aoFilterInputs.ImportedFiles.TryGetValue(aoFilterInputs.FileLUT(liFileID), loImportedFile) = True) Then
                        'iterate through the original matched set of indexes (from
                        'the optics filters) and skim off the rows associated to the
                        'current file that is being worked with here
                        Call loMatchedRows.Clear()
                        For liIdx As Integer = 0 To laOrigMatchArray.Length - 1
                            If (laCanNetworkIDs(laOrigMatchArray(liIdx)) = liFileID) Then
                                Call loMatchedRows.UnsafeAdd(laOrigMatchArray(liIdx))
                            End If
                        Next

                        If (loMatchedRows.Count() <> 0) Then
                            Dim loRange As (Byte, Byte) = GetSensorRange(lbaSensorIDs,
                                                                         laTemperature,
                                                                         loMatchedRows)

                            Dim lfSampleWidth As Single = loImportedFile.SampleWidth.GetValue(eUnit.Millimeters)
                            Dim liSensorCount As Integer = loImportedFile.SensorCount.GetValue()

                            ' A fresh copy for each file, so NaN marks from an earlier file do
                            ' not carry over.
                            Call laTemperature.CopyTo(laNewMask,
                                                      0)

                            Call BarRemoval(aoView:=aoView,
                                            aoTargetMatches:=loMatchedRows,
                                            afAllTemperatures:=laNewMask,
                                            aiAllSensorIDs:=lbaSensorIDs,
                                            aiAllRowIds:=liRowIDs,
                                            aiMinSensorID:=loRange.Item1,
                                            aiMaxSensorID:=loRange.Item2,
                                            aSensorCount:=liSensorCount,
                                            aSampleWidth:=lfSampleWidth)

                            Call laTemperature.CopyTo(laNewMask,
                                                      0)

                            lbResult = EdgeFilter(aoView:=aoView,
                                                  aoTargetMatches:=loMatchedRows,
                                                  aSensorCount:=liSensorCount,
                                                  aSampleWidth:=lfSampleWidth,
                                                  afAllTemperatures:=laNewMask,
                                                  aiAllSensorIDs:=lbaSensorIDs,
                                                  aiAllRowIds:=liRowIDs,
                                                  aiMinSensorID:=loRange.Item1,
                                                  aiMaxSensorID:=loRange.Item2)

                            ' A False result stops the loop, and files not yet processed
                            ' contribute no rows.
                            If (lbResult = False) Then
                                Exit For
                            End If


                            ' Files are appended in HashSet enumeration order, not in the
                            ' order they appeared in the matches.
                            Call aoMatchedIndexes.AddRange(loMatchedRows.AsSegment())
                        End If
                    End If
                Next liFileID
            End If
        End If

        Return (lbResult)
    End Function

    Private Shared Function GetSensorRange(ByVal aAllSensors() As Byte,
                                           ByVal aAllTemperatures() As Single,
                                           ByVal aIndexes As FixedList(Of Integer)) As (Byte, Byte)
        Dim liTemp As Integer
        Dim liMinRange = Byte.MaxValue
        Dim liMaxRange As Byte = 0

        For liIndexer As Integer = 0 To aIndexes.Count - 1
            ' Only the first Count positions of SourceArray are read.
            liTemp = aIndexes.SourceArray(liIndexer)
            ' NaN readings are left out, so the range covers only sensors that have a reading.
            If (Single.IsNaN(aAllTemperatures(liTemp)) = False) Then
                If (liMinRange > aAllSensors(liTemp)) Then
                    liMinRange = aAllSensors(liTemp)
                End If

                If (liMaxRange < aAllSensors(liTemp)) Then
                    liMaxRange = aAllSensors(aIndexes.SourceArray(liIndexer))
                End If
            End If
        Next liIndexer

        ' If every matched temperature is NaN, this returns (255, 0). The sensor loops in
        ' BarRemoval and EdgeFilter then run zero times and leave the match list empty.
        Return (liMinRange,
                liMaxRange)
    End Function

    Private Function EdgeFilter(ByVal aoView As MachineDataView,
                                ByVal aoTargetMatches As FixedList(Of Integer),
                                ByVal aSensorCount As Integer,
                                ByVal aSampleWidth As Single,
                                ByVal afAllTemperatures() As Single,
                                ByVal aiAllSensorIDs() As Byte,
                                ByVal aiAllRowIds() As Integer,
                                ByVal aiMinSensorID As Integer,
                                ByVal aiMaxSensorID As Integer) As Boolean

        ' Temperatures are in Celsius and distances in millimeters, so this is degrees per
        ' millimeter. With a SampleWidth of 10 mm, two adjacent sensors must differ by more
        ' than 150 °C to cross it.
        Const ciSlopeTarget As Double = 15.0

        If (Me.Method.GetValue = eColdEdgeFilterMethod.None) OrElse
           (aoTargetMatches.Count = 0) Then
            Return (True) 'return true because there is nothing to filter...
        End If

        If (Me.Method.GetValue = eColdEdgeFilterMethod.Slope1) Then
            'all targetmatches match on filter 1
            'apply filter 1 rules on matches
            Dim laSlopeScratchBuffer(aSensorCount - 1) As Single

            For liIdx As Integer = 0 To laSlopeScratchBuffer.Length - 1
                ' Entry k is the distance in mm across k sensor steps, and entry 0 is 0.
                ' Sensor ID differences inside a row must stay below aSensorCount or the
                ' lookup goes out of range.
                laSlopeScratchBuffer(liIdx) = (aSampleWidth * liIdx)
            Next liIdx

            'create a new list to hold the matched indexes so that we
            'can work with them and set the ones to NaN that we want
            Dim liTargetMatchIndexes As ArraySegment(Of Integer) = aoView.GetIndex(aoTargetMatches.AsSegment())
            ' Clear must come after GetIndex, which takes the current matches as its input.
            ' Matches are rebuilt from scratch in the block after the row loop.
            Call aoTargetMatches.Clear()
            Dim liOuterSpanEnd As Integer
            Dim liOuterSpanBegin As Integer
            Dim liOuterSpanCurrent As Integer
            Dim liOuterSpanDataIdx As Integer
            Dim liOuterSpanCurrentSensorID As Integer
            Dim liNewRow As Boolean
            Dim liSourceRowID As Integer
            Dim liOuterSpanRowCounter As Integer
            Dim liRow As Integer

            'important note: changes must be made with respect to the
            'target matches because they represent the current state and
            'sensors replaced with NaN should be removed from the matched
            'state.  in this way, the consecutive gap of 10 logic can
            'be applied safely, continuing with the guidance about
            'the miss-match against FPIV in "the other" code that has
            'a slightly different implementation
            liOuterSpanEnd = CInt(aiMinSensorID + Math.Ceiling(((aiMaxSensorID - aiMinSensorID) + 1) / 3)) - 1
            liOuterSpanBegin = CInt(aiMaxSensorID - Math.Ceiling(((aiMaxSensorID - aiMinSensorID) + 1) / 3)) + 1

            Dim loSpan As New List(Of Integer)(capacity:=aSensorCount)

            ' Needs at least one match. The Count = 0 check above guarantees it here, and
            ' BarRemoval relies on its callers for the same.
            liSourceRowID = aiAllRowIds(liTargetMatchIndexes(0))

            Do
                ' Entries of one row must be adjacent in liTargetMatchIndexes. A row ID change
                ' starts a new row, so a row split by another row's entries is treated as two
                ' rows.
                liOuterSpanDataIdx = liTargetMatchIndexes(liOuterSpanCurrent)

                If (Single.IsNaN(afAllTemperatures(liOuterSpanDataIdx)) = False) Then
                    loSpan.Add(liOuterSpanDataIdx)
                End If

                liOuterSpanCurrent += 1

                If (liOuterSpanCurrent = liTargetMatchIndexes.Count()) Then
                    liNewRow = True
                Else
                    If (liSourceRowID <> aiAllRowIds(liTargetMatchIndexes(liOuterSpanCurrent))) Then
                        liSourceRowID = aiAllRowIds(liTargetMatchIndexes(liOuterSpanCurrent))
                        liNewRow = True
                    Else
                        liNewRow = False
                    End If
                End If

                If (liNewRow = True) Then
                    liOuterSpanRowCounter += 1
                    ' Every row is counted, even one whose entries are all NaN. This keeps the
                    ' row ordinals used after the loop in step with the row ID changes.
                    liNewRow = (loSpan.Count > 0)
                End If

                If (liNewRow = True) Then
                    Dim liStart As Integer = loSpan(0)
                    Dim liStop As Integer = loSpan.Last()
                    Dim liIndexer As Integer
                    Dim lfCurrentDelta As Single
                    Dim lfPreviousDelta As Single

                    'start with the first sensor in the span (that is not NaN'd)
                    'look at the next sensor over, calculate the slope, if it
                    'penalty exists (temp >15) look at the next 20%, calculate the
                    'ratio between the slope or the it is as the slope from the
                    'mean of the 20% to the closets neighboring sensor.  if that
                    'also crosses the penalty, then set the contributing sensors
                    'to NaN and move on:

                    For liIndexer = 0 To loSpan.Count - 1
                        'assign the row to a working buffer
                        liRow = loSpan(liIndexer)
                        'turn off the filter once we hit a sensor from the inner 1/3
                        liOuterSpanCurrentSensorID = aiAllSensorIDs(liRow)
                        If (liOuterSpanCurrentSensorID >= liOuterSpanBegin) Then

                            ' For the span's first entry, liStart equals liRow and the
                            ' distance is 0. The slope is then 0/0 = NaN, which fails every
                            ' comparison, so liStart just stays.
                            lfCurrentDelta = (afAllTemperatures(liRow) - afAllTemperatures(liStart)) / laSlopeScratchBuffer(liOuterSpanCurrentSensorID - aiAllSensorIDs(liStart))

                            If (lfCurrentDelta < -ciSlopeTarget) Then
                                If (liRow = liStop) Then
                                    afAllTemperatures(liRow) = Single.NaN
                                Else
                                    Dim lfCumulativeTemp As Single = 0.0
                                    Dim lfCumulativeDis As Single = 0.0
                                    Dim liSensorsInSpan As Integer = (loSpan.Count - liIndexer)
                                    Dim liTemp As Integer

                                    For liInnerIndex As Integer = liIndexer To loSpan.Count() - 1
                                        liTemp = loSpan(liInnerIndex)
                                        lfCumulativeTemp += afAllTemperatures(liTemp)
                                        lfCumulativeDis += laSlopeScratchBuffer(aiAllSensorIDs(liTemp) - aiAllSensorIDs(liStart))
                                    Next liInnerIndex

                                    ' This is the aggregate slope of the remaining tail from
                                    ' liStart. Example: 10 mm spacing, start 120 °C, tail 0 °C
                                    ' and 0 °C at 1 and 2 steps. That gives (0 - 240) / 30 =
                                    ' -8, so nothing is removed.
                                    lfPreviousDelta = ((lfCumulativeTemp - (afAllTemperatures(liStart) * liSensorsInSpan)) / lfCumulativeDis)
                                    If (lfPreviousDelta < -ciSlopeTarget) Then
                                        For liSetter As Integer = liIndexer To loSpan.Count - 1
                                            afAllTemperatures(loSpan(liSetter)) = Single.NaN
                                        Next liSetter
                                    End If
                                    ' After one steep drop, the forward scan of this row ends
                                    ' whether or not the tail was removed.
                                    Exit For
                                End If
                            Else
                                liStart = liRow
                            End If
                        Else
                            liStart = liRow
                        End If
                    Next liIndexer

                    ' Forward-pass NaNs do not remove entries from loSpan, so the backward
                    ' pass walks the same entries.
                    liStop = loSpan.Last()

                    For liIndexer = loSpan.Count() - 1 To 0 Step -1

                        liRow = loSpan(liIndexer)
                        'turn off the filter once we hit a sensor from the inner 1/3 if spanning backwards
                        liOuterSpanCurrentSensorID = aiAllSensorIDs(liRow)
                        If (liOuterSpanCurrentSensorID <= liOuterSpanEnd) Then

                            'removed the absolute value in front of the delta.  we do not want to delete a sensor < -15 for all sensors
                            lfCurrentDelta = (afAllTemperatures(liRow) - afAllTemperatures(liStop)) / laSlopeScratchBuffer(aiAllSensorIDs(liStop) - liOuterSpanCurrentSensorID)

                            If (lfCurrentDelta < -ciSlopeTarget) Then
                                'This is complex, need to calculate slope based on:
                                'If only two values exist, but in an aoColumn and are adjacent, this could be a calculation based on a mean slope or ...
                                'KEEP THIS IN MIND IF WE START MODIFYING THIS LOGIC
                                liStart = loSpan(0)
                                If (liRow = liStart) Then
                                    afAllTemperatures(liRow) = Single.NaN
                                Else
                                    Dim lfCumulativeTemp As Single = 0.0
                                    Dim lfCumulativeDis As Single = 0.0
                                    Dim liSensorsInSpan As Integer = (liIndexer + 1)
                                    Dim liTemp As Integer

                                    For liInnerIndex As Integer = 0 To liIndexer
                                        liTemp = loSpan(liInnerIndex)
                                        lfCumulativeTemp += afAllTemperatures(liTemp)
                                        lfCumulativeDis += laSlopeScratchBuffer(aiAllSensorIDs(liStop) - aiAllSensorIDs(liTemp))
                                    Next liInnerIndex

                                    ' The head segment is measured against liStop. If the test
                                    ' fails, the scan goes on without moving liStop, unlike
                                    ' the forward pass, which stops.
                                    lfPreviousDelta = ((lfCumulativeTemp - (afAllTemperatures(liStop) * liSensorsInSpan)) / lfCumulativeDis)
                                    If (lfPreviousDelta < -ciSlopeTarget) Then
                                        For liSetter As Integer = 0 To liIndexer
                                            afAllTemperatures(loSpan(liSetter)) = Single.NaN
                                        Next liSetter
                                        Exit For
                                    End If
                                End If
                            Else
                                liStop = liRow
                            End If
                        Else
                            liStop = liRow
                        End If
                    Next liIndexer

                    loSpan.Clear()
                End If

            Loop While (liOuterSpanCurrent <> liTargetMatchIndexes.Count())

            ' Matches are re-added one sensor ID at a time. The rebuilt list is therefore
            ' grouped by sensor, then by row order, not in the original order.
            If (liOuterSpanRowCounter > 0) Then
                Dim loConsecutiveRulesList As New List(Of Integer)(liOuterSpanRowCounter)
                Dim laRowMatchTranslator(liOuterSpanRowCounter - 1) As Integer
                Dim laInclusionFlags(liOuterSpanRowCounter - 1) As Boolean
                Dim liSensor As Integer
                Dim liOuterSensorIndex As Integer
                Dim loRowList As List(Of Integer)

                For ff As Integer = aiMinSensorID To aiMaxSensorID
                    'for a given sensorID, we need to run through the entire
                    'array of matches and based on the sensor ID, create a new
                    'array that holds values with row ids for matches of those
                    'with the row id set to NaN
                    'so if we assume liOuterSpanRowCount of 2 and then enumerate
                    'i0 through i63, for each connected line, we have a size 2
                    'array and two boolean flags.  a for loop will then flip the
                    'boolean flags on for all values that copies a corresponding
                    'matched row id into the size two array.
                    For ll As Integer = 0 To liOuterSpanRowCounter - 1
                        ' -1 marks a row that has no entry for this sensor.
                        laRowMatchTranslator(ll) = -1
                        laInclusionFlags(ll) = False
                    Next ll

                    liSensor = 0
                    ' liSensor counts row changes the same way the row loop above did, so it
                    ' indexes the same rows.
                    liSourceRowID = aiAllRowIds(liTargetMatchIndexes(0))

                    For liOuterSenorIdx As Integer = 0 To liTargetMatchIndexes.Count - 1
                        liOuterSensorIndex = liTargetMatchIndexes(liOuterSenorIdx)

                        If (liSourceRowID <> aiAllRowIds(liOuterSensorIndex)) Then
                            liSourceRowID = aiAllRowIds(liOuterSensorIndex)
                            liSensor += 1
                        End If

                        If (aiAllSensorIDs(liOuterSensorIndex) = ff) Then
                            laRowMatchTranslator(liSensor) = liOuterSensorIndex

                            If (Single.IsNaN(afAllTemperatures(liOuterSensorIndex)) = False) Then
                                laInclusionFlags(liSensor) = True
                            Else
                                laInclusionFlags(liSensor) = False
                            End If
                        End If

                        If (liSensor = liOuterSpanRowCounter) Then
                            Exit For
                        End If
                    Next

                    loConsecutiveRulesList.Clear()

                    ColdEdgeFilter.ApplyConsecutiveRule(laInclusionFlags,
                                                        loConsecutiveRulesList)

                    loRowList = New List(Of Integer)(loConsecutiveRulesList.Count)
                    For Each lr As Integer In loConsecutiveRulesList
                        ' Rows inside a bridged gap come back even if their entry was set to
                        ' NaN above. Only rows with no entry for this sensor are skipped.
                        If (laRowMatchTranslator(lr) <> -1) Then
                            loRowList.Add(laRowMatchTranslator(lr))
                        End If
                    Next lr
                    aoTargetMatches.AddRange(loRowList)
                Next ff
            End If

            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Marks an isolated spike or dip in the outer thirds of each row as NaN, then rebuilds
    ''' aoTargetMatches with the consecutive-row rule. The threshold is ±10 °C per mm in both
    ''' directions.
    ''' </summary>
    Private Shared Sub BarRemoval(ByVal aoView As MachineDataView,
                                  ByVal aoTargetMatches As FixedList(Of Integer),
                                  ByVal afAllTemperatures() As Single,
                                  ByVal aiAllSensorIDs() As Byte,
                                  ByVal aiAllRowIds() As Integer,
                                  ByVal aiMinSensorID As Integer,
                                  ByVal aiMaxSensorID As Integer,
                                  ByVal aSensorCount As Integer,
                                  ByVal aSampleWidth As Single)

        'all targetmatches match on filter 1
        'apply filter 1 rules on matches
        Dim laSlopeScratchBuffer(aSensorCount - 1) As Single
        For liIdx As Integer = 0 To laSlopeScratchBuffer.Length - 1
            laSlopeScratchBuffer(liIdx) = (aSampleWidth * liIdx)
        Next liIdx
        'create a new list to hold the matched indexes so that we
        'can work with them and set the ones to NaN that we want
        Dim liTargetMatchIndexes As ArraySegment(Of Integer) = aoView.GetIndex(aoTargetMatches.AsSegment())
        Call aoTargetMatches.Clear()
        Dim liOuterSpanEnd As Integer
        Dim liOuterSpanBegin As Integer
        Dim liOuterSpanCurrent As Integer
        Dim liOuterSpanDataIdx As Integer
        Dim liOuterSpanCurrentSensorID As Integer
        Dim liNewRow As Boolean
        Dim liSourceRowID As Integer
        Dim liOuterSpanRowCounter As Integer
        'important note: changes must be made with respect to the
        'target matches because they represent the current state and
        'sensors replaced with NaN should be removed from the matched
        'state.  in this way, the consecutive gap of 10 logic can
        'be applied safely, continuing with the guidance about
        'the miss-match against FPIV in "the other" code that has
        'a slightly different implementation
        liOuterSpanEnd = CInt(aiMinSensorID + Math.Ceiling(((aiMaxSensorID - aiMinSensorID) + 1) / 3)) - 1
        liOuterSpanBegin = CInt(aiMaxSensorID - Math.Ceiling(((aiMaxSensorID - aiMinSensorID) + 1) / 3)) + 1

        Dim loSpan As New List(Of Integer)(capacity:=aSensorCount)

        liSourceRowID = aiAllRowIds(liTargetMatchIndexes(0))

        Do
            liOuterSpanDataIdx = liTargetMatchIndexes(liOuterSpanCurrent)

            If (Single.IsNaN(afAllTemperatures(liOuterSpanDataIdx)) = False) Then
                loSpan.Add(liOuterSpanDataIdx)
            End If

            liOuterSpanCurrent += 1

            If (liOuterSpanCurrent = liTargetMatchIndexes.Count()) Then
                liNewRow = True
            Else
                If (liSourceRowID <> aiAllRowIds(liTargetMatchIndexes(liOuterSpanCurrent))) Then
                    liSourceRowID = aiAllRowIds(liTargetMatchIndexes(liOuterSpanCurrent))
                    liNewRow = True
                Else
                    liNewRow = False
                End If
            End If

            If (liNewRow = True) Then
                liOuterSpanRowCounter += 1
                liNewRow = (loSpan.Count > 0)
            End If

            If (liNewRow = True) Then
                Dim liStart As Integer = loSpan(0)
                Dim liTest As Integer
                Dim liTempDifferential As Integer
                Dim lfSlope As Single
                Dim lfPreviousSlope As Single

                For liIdx As Integer = 0 To loSpan.Count() - 1
                    liTest = loSpan(liIdx)
                    liOuterSpanCurrentSensorID = aiAllSensorIDs(liTest)

                    If (liOuterSpanCurrentSensorID >= liOuterSpanBegin) Then
                        'calculate our current slope as a product of the difference
                        'of i1 subtracted by i0 divided by the difference of d0
                        'differences are always positive because then the nevative direction
                        'will be taken care of by the division
                        liTempDifferential = liOuterSpanCurrentSensorID - aiAllSensorIDs(liStart)
                        ' A first entry gives 0/0 = NaN here, which fails both tests below.
                        lfSlope = afAllTemperatures(liTest) - afAllTemperatures(liStart)
                        lfSlope = lfSlope / laSlopeScratchBuffer(liTempDifferential)

                        'test if we deleted the previous sensor because of the criteria
                        If (liIdx + 1 = loSpan.Count()) Then 'if we are on the last sensor of the span
                            ' The last entry has no successor. The second slope is set to the
                            ' same-signed extreme so that only lfSlope decides, and to 0 so
                            ' that neither test fires.
                            If (lfSlope < -10.0) Then 'if slope from start is very negative, look at slope difference from end
                                lfPreviousSlope = Single.MinValue
                            ElseIf (lfSlope > 10.0) Then 'if slope from start is very positive, look at slope difference from end
                                lfPreviousSlope = Single.MaxValue
                            Else
                                lfPreviousSlope = 0
                            End If
                        Else 'if we are not the last sensor, look at slope difference from end
                            liTempDifferential = aiAllSensorIDs(loSpan(liIdx + 1)) - liOuterSpanCurrentSensorID
                            ' Positive when this sensor is warmer than the next one. Together
                            ' with lfSlope, this checks whether the sensor stands out from
                            ' both neighbors.
                            lfPreviousSlope = afAllTemperatures(liTest) - afAllTemperatures(loSpan(liIdx + 1))
                            lfPreviousSlope = lfPreviousSlope / laSlopeScratchBuffer(liTempDifferential)
                        End If

                        'if both slopes are lower enough
                        'optictc7 filter 9 has changed to 10
                        If ((lfSlope < -10.0) AndAlso (lfPreviousSlope < -10.0)) _
                        OrElse ((lfSlope > 10.0) AndAlso (lfPreviousSlope > 10.0)) Then 'This change just checks for positive roll
                            ' Example: 10 mm spacing with neighbors at 140 °C and this sensor
                            ' at 30 °C. Both slopes are -11, so it is removed. Only the first
                            ' such sensor per row and direction is removed.
                            afAllTemperatures(liTest) = Single.NaN
                            Exit For
                        End If

                        liStart = liTest
                    Else
                        liStart = liTest
                    End If
                Next liIdx

                ' liStart now serves as the right-hand neighbor for the backward pass.
                liStart = loSpan.Last()

                For liIdx As Integer = loSpan.Count - 1 To 0 Step -1
                    liTest = loSpan(liIdx)
                    liOuterSpanCurrentSensorID = aiAllSensorIDs(liTest)

                    If (liOuterSpanCurrentSensorID <= liOuterSpanEnd) Then
                        'calculate our current slope as a product of the difference
                        'of i1 subtracted by i0 divided by the difference of d0
                        liTempDifferential = (aiAllSensorIDs(liStart) - liOuterSpanCurrentSensorID)
                        lfSlope = afAllTemperatures(liTest) - afAllTemperatures(liStart)
                        lfSlope = lfSlope / laSlopeScratchBuffer(liTempDifferential)

                        'test if previous entry was deleted or we are at the edge
                        If (liIdx = 0) Then 'if we are at the first sensor of the span
                            If (lfSlope < -10.0) Then 'if slope from end is very negative, look at slope difference from start
                                lfPreviousSlope = Single.MinValue
                            ElseIf (lfSlope > 10.0) Then 'if slope from end is very positive, look at slope difference from start
                                lfPreviousSlope = Single.MaxValue
                            Else
                                lfPreviousSlope = 0
                            End If
                        Else 'if we are not the first sensor, look at slope difference from previous
                            liTempDifferential = (liOuterSpanCurrentSensorID - aiAllSensorIDs(loSpan(liIdx - 1)))
                            lfPreviousSlope = afAllTemperatures(liTest) - afAllTemperatures(loSpan(liIdx - 1))
                            lfPreviousSlope = lfPreviousSlope / laSlopeScratchBuffer(liTempDifferential)
                        End If

                        'if both slopes are lower enough
                        'optictc7 filter 9 has changed to 10
                        If ((lfSlope < -10.0) AndAlso (lfPreviousSlope < -10.0)) _
                        OrElse ((lfSlope > 10.0) AndAlso (lfPreviousSlope > 10.0)) Then 'This change just checks for positive roll
                            afAllTemperatures(liTest) = Single.NaN
                            Exit For
                        End If

                        liStart = liTest
                    Else
                        liStart = liTest
                    End If
                Next liIdx

                loSpan.Clear()
            End If

        Loop While (liOuterSpanCurrent <> liTargetMatchIndexes.Count())

        If (liOuterSpanRowCounter > 0) Then
            Dim loRowList As New List(Of Integer)(liOuterSpanRowCounter)
            Dim loConsecutiveRulesList As New List(Of Integer)(liOuterSpanRowCounter)
            Dim laRowMatchTranslator(liOuterSpanRowCounter - 1) As Integer
            Dim laInclusionFlags(liOuterSpanRowCounter - 1) As Boolean
            Dim liSensor As Integer
            Dim liOuterSensorIndex As Integer

            ' Same per-sensor rebuild as in EdgeFilter. The output is grouped by sensor ID.
            For ff As Integer = aiMinSensorID To aiMaxSensorID
                'for a given sensorID, we need to run through the entire
                'array of matches and based on the sensor ID, create a new
                'array that holds values with row ids for matches of those
                'with the row id set to NaN
                'so if we assume liOuterSpanRowCount of 2 and then enumerate
                'i0 through i63, for each connected line, we have a size 2
                'array and two boolean flags.  a for loop will then flip the
                'boolean flags on for all values that copies a corresponding
                'matched row id into the size two array.
                For ll As Integer = 0 To liOuterSpanRowCounter - 1
                    laRowMatchTranslator(ll) = -1
                    laInclusionFlags(ll) = False
                Next ll

                liSensor = 0
                liSourceRowID = aiAllRowIds(liTargetMatchIndexes(0))

                For liOuterSenorIdx As Integer = 0 To liTargetMatchIndexes.Count - 1
                    liOuterSensorIndex = liTargetMatchIndexes(liOuterSenorIdx)

                    If (liSourceRowID <> aiAllRowIds(liOuterSensorIndex)) Then
                        liSourceRowID = aiAllRowIds(liOuterSensorIndex)
                        liSensor += 1
                    End If

                    If (aiAllSensorIDs(liOuterSensorIndex) = ff) Then
                        laRowMatchTranslator(liSensor) = liOuterSensorIndex

                        If (Single.IsNaN(afAllTemperatures(liOuterSensorIndex)) = False) Then
                            laInclusionFlags(liSensor) = True
                        Else
                            laInclusionFlags(liSensor) = False
                        End If
                    End If

                    If (liSensor = liOuterSpanRowCounter) Then
                        Exit For
                    End If
                Next

                loConsecutiveRulesList.Clear()
                loRowList.Clear()

                ColdEdgeFilter.ApplyConsecutiveRule(laInclusionFlags,
                                                    loConsecutiveRulesList)

                For Each lr As Integer In loConsecutiveRulesList
                    If (laRowMatchTranslator(lr) <> -1) Then
                        loRowList.Add(laRowMatchTranslator(lr))
                    End If
                Next lr
                aoTargetMatches.AddRange(loRowList)
            Next ff
        End If
    End Sub

    ''' <summary>
    ''' Returns the indexes to keep from a per-row flag array. A run of at least 10 consecutive
    ''' True entries is kept. A gap of under 100 entries directly before such a run is pulled in
    ''' with it. A short run at the very start is kept. Later short runs are dropped unless a
    ''' later run of 10 bridges back over them. Empty input adds nothing. An all-False input
    ''' shorter than 100 entries returns every index.
    ''' </summary>
    Friend Shared Sub ApplyConsecutiveRule(ByVal abInclusionCandidates() As Boolean,
                                           ByVal aoMatches As IList(Of Integer))

        Dim liMatchStart As Integer = -1
        Dim liMatchStop As Integer = -1

        If (abInclusionCandidates Is Nothing) Then
            Throw (New ArgumentNullException(paramName:="abInclusionCandidates"))
        End If

        If (aoMatches Is Nothing) Then
            Throw (New ArgumentNullException(paramName:="aoMatches"))
        End If

        Dim loMissingRange As New Range()
        Dim loFoundRange As New Range()

        For idx As Integer = 0 To abInclusionCandidates.Length - 1
            If (abInclusionCandidates(idx) = True) Then
                Call loFoundRange.Add(idx)
                ' The test is for exactly 10, so the bridge below runs once, when the run
                ' first reaches 10. After the bridge, Length jumps past 10 and never matches
                ' again.
                If (loFoundRange.Length = 10) Then
                    If (loMissingRange.Length > 0) AndAlso
                       (loMissingRange.Length < 100) Then
                        ' This pulls the found range back to the start of the preceding gap.
                        ' Example: F,F,F followed by ten T gives found 0..12, later emitted as
                        ' 0..12.
                        Call loFoundRange.Add(loMissingRange.StartIndex)
                    End If
                    If (loMissingRange.Length <> 0) Then
                        Call loMissingRange.Reset()
                    End If
                End If
            Else
                Call loMissingRange.Add(idx)
                ' A run of 10 or more is ended by this False, so it is emitted in full.
                If (loFoundRange.Length > 9) Then
                    For ff As Integer = loFoundRange.StartIndex To loFoundRange.StopIndex
                        Call aoMatches.Add(ff)
                    Next

                    Call loFoundRange.Reset()
                ElseIf (loFoundRange.Length <> 0) AndAlso (loMissingRange.StartIndex < loFoundRange.StartIndex) Then
                    Call loFoundRange.Reset()
                ElseIf (loFoundRange.Length <> 0) AndAlso (loFoundRange.StartIndex < loMissingRange.StartIndex) Then
                    For ff As Integer = loFoundRange.StartIndex To loFoundRange.StopIndex
                        Call aoMatches.Add(ff)
                    Next
                    Call loFoundRange.Reset()
                End If
            End If
        Next

        ' These branches handle whatever range is still open when the array ends.
        If (loFoundRange.Length <> 0) AndAlso
           (loMissingRange.Length = 0) Then
            liMatchStart = loFoundRange.StartIndex
            liMatchStop = loFoundRange.StopIndex
        ElseIf (loFoundRange.Length = 0) AndAlso
               (loMissingRange.Length <> 0) AndAlso
               (loMissingRange.Length < 100) Then
            liMatchStart = loMissingRange.StartIndex
            liMatchStop = loMissingRange.StopIndex
        ElseIf (loFoundRange.Length <> 0) AndAlso
               (loMissingRange.Length <> 0) AndAlso
               (loFoundRange.StartIndex < loMissingRange.StartIndex) Then
            If (loMissingRange.Length < 100) Then
                liMatchStart = loFoundRange.StartIndex
                liMatchStop = loMissingRange.StopIndex
            End If
        ElseIf (loFoundRange.Length <> 0) AndAlso
               (loMissingRange.Length <> 0) AndAlso
               (loMissingRange.StartIndex < loFoundRange.StartIndex) AndAlso
               (loMissingRange.Length < 100) Then
            liMatchStart = loMissingRange.StartIndex
            liMatchStop = loFoundRange.StopIndex
        End If

        If (liMatchStart <> -1) AndAlso
           (liMatchStop <> -1) Then
            For ff As Integer = liMatchStart To liMatchStop
                Call aoMatches.Add(ff)
            Next
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return (Me.Name.GetValue())
    End Function

    ''' <summary>
    ''' Only Method is compared. Name, Variable and IsApplicable do not affect a match.
    ''' </summary>
    Friend Overrides Function Matches(ByVal aoComparison As FilterBase) As Boolean
        If (TypeOf aoComparison Is ColdEdgeFilter = False) Then
            Return (False)
        End If

        Dim loTest As ColdEdgeFilter = CType(aoComparison, ColdEdgeFilter)

        If (Me.Method.ValueMatches(loTest.Method)) = False Then
            Return (False)
        End If

        Return (True)
    End Function

    Protected Overrides Sub Validate()
        MyBase.IsValid = True
    End Sub

    ''' <summary>
    ''' Tracks only the lowest and highest value added, not whether the values in between were
    ''' added. Length is StopIndex - StartIndex + 1, so skipped values still count. StartIndex
    ''' -1 means empty.
    ''' </summary>
    Private Class Range
        Private miStartIndex As Integer

        Friend Property StartIndex As Integer
            Get
                Return miStartIndex
            End Get
            Private Set
                miStartIndex = Value
            End Set
        End Property

        Friend Property StopIndex As Integer

        Friend Property Length As Integer

        Friend Sub Add(ByVal aiValue As Integer)
            ' StopIndex also starts at -1, so the first value added becomes both StartIndex
            ' and StopIndex.
            If (Me.StartIndex = -1) Then
                Me.StartIndex = aiValue
            End If

            If (aiValue < Me.StartIndex) Then
                Me.StartIndex = aiValue
            ElseIf (aiValue > Me.StopIndex) Then
                Me.StopIndex = aiValue
            End If

            Me.Length = (Me.StopIndex - Me.StartIndex) + 1
        End Sub

        Friend Sub Reset()
            Me.StartIndex = -1
            Me.StopIndex = -1
            Me.Length = 0
        End Sub

        Public Sub New()
            Call Reset()
        End Sub
    End Class
#End Region

End Class

#Region "TravelDirection Tuple"
Public NotInheritable Class TravelDirection
    Inherits TGInt32
#Region "Constructors"
    Public Sub New(ByVal aiValue As Integer)
        MyBase.New(0)
        MyBase.InternalValue = aiValue
    End Sub 'New

    Friend Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub 'New
#End Region

#Region "Functions"
    Public Function GetValue() As eTravelDirection
        Return DirectCast(Me.InternalValue, eTravelDirection)
    End Function

    Public Overrides Function ToString() As String
        Return (ToString(GetValue()))
    End Function

    Public Overloads Shared Function ToString(value As eTravelDirection) As String
        Dim lsValue As String
        Select Case value
            Case eTravelDirection.EB : lsValue = "EB"
            Case eTravelDirection.NB : lsValue = "NB"
            Case eTravelDirection.SB : lsValue = "SB"
            Case eTravelDirection.WB : lsValue = "WB"
            Case eTravelDirection.Undefined : lsValue = Strings.NoneItem
            ' Values outside the listed members give an empty string, while Undefined gives
            ' the localized none text.
            Case Else : lsValue = ""
        End Select
        Return (lsValue)
    End Function

#End Region
End Class 'TravelDirection

Public NotInheritable Class TravelDirectionArray
    Inherits TGInt32Array

    Public Sub New(ByVal aiID As Integer)
        Me.New(aiID, String.Empty)
    End Sub 'New

    Friend Sub New(ByVal aiID As Integer, ByVal asName As String)
        MyBase.New(aiID, asName)
    End Sub 'New


    Public Function GetValue(ByVal Index As Integer) As eTravelDirection
        Return DirectCast(MyBase.GetValue(Index), eTravelDirection)
    End Function

    ''' <summary>
    ''' The value comes before the index, unlike GetValue, which takes only the index.
    ''' </summary>
    Public Sub SetValue(ByVal Value As eTravelDirection, ByVal Index As Integer)
        MyBase.SetValue(CInt(Value), Index)
    End Sub

    Public Overloads Function ToString(ByVal Index As Integer) As String
        Return (TravelDirection.ToString(GetValue(Index)))
    End Function
End Class 'TravelDirectionArray
#End Region
