' Builds a read-only, display-ready text snapshot of one filter group's settings for a report. The
' constructor takes a project, a machine, a group and an operation filter key, and resolves a
' combined group from the project's filter library. It turns each data-filter parameter, the
' operation filter's file, machine, design, time, sensor and edge choices, the location inclusion
' and every location exclusion into String properties. Range filters become comparison-plus-value
' text, selection filters become "all", "none" or "not all" labels or comma-joined names, and
' coordinates are converted to the project's primary display SRS. Two shared helpers turn an Int32
' selection filter and its lookup table into a label. A scratch list and string builder are shared
' by every list-building step and cleared before each use.
Imports System.Globalization
Imports System.Text
Imports Norrilia.Common
Imports Norrilia.Languages
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' Every public property is a ReadOnly auto-property, so its value can only be written through the
''' backing field (the underscore name) inside the constructor. After construction nothing in the
''' class changes, so an instance is a fixed snapshot of the filters at the time it was built.
''' </summary>
Public NotInheritable Class FilterGroupReportM

#Region " Summary "
    ''' <summary>
    ''' False when the group or project is Nothing, and also when the main condition in the
    ''' constructor is not met. In both cases every text property keeps its String.Empty
    ''' initializer. It becomes True only as the last step of a fully built report.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean


    ''' <summary>
    ''' aoMachine and asOpFilterKey are dereferenced without a Nothing check (aoMachine.Category,
    ''' asOpFilterKey.Length), so callers must pass real objects and at least an empty key.
    ''' asProjectFileName is stored as given.
    ''' </summary>
    Public Sub New(ByVal aoProject As Project, ByVal aoMachine As MachineProject, ByVal aoGroup As FilterGroup, ByVal asProjectFileName As String, ByVal asOpFilterKey As String)

        ' Leaves early before any property is set, so the caller sees IsValid False and all-empty
        ' strings rather than an exception.
        If aoGroup Is Nothing OrElse aoProject Is Nothing Then
            _IsValid = False
            Exit Sub
        End If

        ' Used to join multi-item text. It starts as String.Empty, so the first item gets no
        ' leading separator, and is switched to vbCrLf after each item, which puts later items on
        ' new lines.
        Dim lsSeparator As String
        Dim lsKey As String = Nothing

        ' Written to ExclusionName when there is no operation filter. It is never localized
        ' through Strings, unlike most other placeholder text.
        Const lsNo As String = "No"

        Dim loDataFilter As DataFilter
        Dim loOpFilter As OperationFilter = Nothing
        Dim loFilterSingle As FilterParameterSingle
        Dim loFilterInt32 As FilterParameterInt32
        Dim loFilter As FilterBase
        Dim loTimeFilter As TimeFilter
        Dim loByte As FilterParameterByte

        ' Scratch buffers shared by every section that builds a comma-joined list (compaction
        ' modes, roller direction, sensor IDs and offsets, converted eastings and northings). Each
        ' user clears both first; otherwise one section's items would appear in the next section's
        ' text.
        Dim loCompactionModes As New List(Of String)
        Dim loStringBuilder As New Text.StringBuilder
        ' Stays Nothing when there is no operation filter. The location inclusion section then
        ' takes its "None" path.
        Dim loLoc As LocationFilter = Nothing

        'If the Generator ID is empty and the IsGenerated is false, 
        'it means this operation filter key was not removed during the trim out process used for verify
        'if so we need to export a blank section.  Remember we always need to export at lease Maa Pavement.
        If Not aoProject.FilterLibrary.OperationFilters.TryGetValue(asOpFilterKey, loOpFilter) OrElse Not aoGroup.IsGenerated OrElse (loOpFilter.GeneratorID.Length > 0) Then


            ' Reached when the key is not in the library, when the group is not generated, or when
            ' the library's operation filter has a non-empty GeneratorID. The combined group
            ' merges machine and group filters. When the key is non-empty, loOpFilter is replaced
            ' by the combined group's own operation filter for that key. With an empty key, it
            ' keeps whatever the earlier TryGetValue left in it.
            Dim loCombinedGroup As Common.CombinedFilterGroup = aoProject.FilterLibrary.CreateCombinedGroup(aoMachine, aoGroup)
            If asOpFilterKey.Length > 0 Then
                loOpFilter = loCombinedGroup.OperationFilters(asOpFilterKey)

            End If
            '-----------------------------
            'Header
            '-----------------------------
            Me._ExportDate = Date.Now.ToString("MMM dd, yyyy ", CultureInfo.CurrentCulture) & Date.Now.ToString("T", CultureInfo.CurrentCulture)
            ' The header fields are filled before any filter section, so they are present even
            ' when every filter section falls back to None.
            Me._NorriliaVersion = Common.Utils.ProductVersion
            Me._ProjectFileName = asProjectFileName
            Me._GroupName = aoGroup.Name
            ' Looks up the generator by the group's GeneratorID through the dictionary indexer.
            ' The group's generator must therefore be present in GroupGenerators.
            Me._GeneratorName = aoProject.FilterLibrary.GroupGenerators(aoGroup.GeneratorID.GetValue).Name

            ' The category stored here later decides which sensor branch runs. Only
            ' DielectricProfiler and PavingThermalProfiler produce sensor, calibration or edge
            ' text.
            Me._MachineCategory = aoMachine.Category
            '-----------------------------
            ' DataFilters Section
            '-----------------------------
            loDataFilter = loCombinedGroup.DataFilter
            ' The data-filter section runs only when at least one item reports IsApplicable.
            ' Otherwise the Else branch sets every range and selection field to a None text in one
            ' block.
            If loDataFilter IsNot Nothing AndAlso loDataFilter.Any(Function(item) item.IsApplicable.GetValue()) Then
                loCompactionModes.Clear()
                loStringBuilder.Clear()

                'Compaction Modes
                loByte = loDataFilter.ItemAsByte(eFilterVariable.CompactionMode)
                ' When there is no compaction-mode parameter, CompMode keeps String.Empty. This is
                ' not the Strings.None used when no data filter item applies.
                If loByte IsNot Nothing Then
                    'Set sMC string
                    If loByte.SelectAll.GetValue OrElse loByte.SelectedValues.Length = 3 Then
                        ' Either the SelectAll flag or exactly three selected values counts as all
                        ' selected. An empty selection gives AllUnselected. Any other count lists
                        ' the selected modes by name.
                        Me._CompMode = Strings.AllSelected
                    ElseIf loByte.SelectedValues.Length = 0 Then
                        Me._CompMode = Strings.AllUnselected
                    Else
                        ' Each selected byte is turned into its display name through
                        ' CompactionMode.ToString. The names are then joined with a bare comma and
                        ' no spaces, so two selected values give text of the form "nameA,nameB".
                        For Each lyValue As Byte In loByte.SelectedValues.GetValues
                            loCompactionModes.Add(CompactionMode.ToString(lyValue))
                        Next
                        loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                        Me._CompMode = loStringBuilder.ToString
                    End If
                End If

                'Amplitude
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.Amplitude)
                ' Amplitude uses the pattern shared with frequency, ICMV, speed, impacts and
                ' temperature. A missing parameter gives the None comparison text for both bounds.
                ' Otherwise each bound starts as the comparison's own text, and a space and the
                ' value are appended only when the comparison is not None. For example, a min
                ' comparison with MinValue 10 yields the comparison text followed by " 10".
                If loFilterSingle Is Nothing Then
                    _AmpMin = Comparison.ToString(eComparison.None)
                    _AmpMax = Comparison.ToString(eComparison.None)
                Else

                    _AmpMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        ' AmpMin reads back the backing field just assigned above, so this line
                        ' appends the value to the comparison text instead of replacing it. The
                        ' same read-back-and-append step is used for every Min/Max pair below.
                        _AmpMin = AmpMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    _AmpMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        _AmpMax = AmpMax & " " & loFilterSingle.MaxValue.ToString
                    End If

                End If

                'Frequency
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.Frequency)
                ' Frequency follows the same null and None rules as amplitude, writing FreqMin and
                ' FreqMax.
                If loFilterSingle Is Nothing Then
                    _FreqMin = Comparison.ToString(eComparison.None)
                    _FreqMax = Comparison.ToString(eComparison.None)
                Else

                    _FreqMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        _FreqMin = FreqMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    _FreqMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        _FreqMax = FreqMax & " " & loFilterSingle.MaxValue.ToString
                    End If

                End If

                'Pass Count
                loFilterInt32 = loDataFilter.ItemAsInt32(eFilterVariable.PassCount)
                ' A missing pass-count parameter leaves PassCount as String.Empty. The SelectAll
                ' flag takes priority over the selected-value count.
                If loFilterInt32 IsNot Nothing Then
                    If loFilterInt32.SelectAll.GetValue Then
                        'Set sPASS to ALL
                        Me._PassCount = Strings.AllSelected
                    Else
                        ' The label comes from how many passes are selected. None selected gives
                        ' AllUnselected. One gives Strings.Pass followed by the value, so a single
                        ' value of 4 becomes Strings.Pass & "4". Exactly 20 gives AllSelected, and
                        ' any other count gives NotAllSelected.
                        Select Case loFilterInt32.SelectedValues.Length
                            Case 0
                                'Set sPASS to NONE
                                Me._PassCount = Strings.AllUnselected
                            Case 1
                                'Set sPASS to PASS # (i.e. PASS 4)
                                Me._PassCount = Strings.Pass & loFilterInt32.SelectedValues.GetValue(0).ToString(CultureInfo.CurrentCulture)
                            Case 20
                                'Set sPASS to ALL
                                Me._PassCount = Strings.AllSelected
                            Case Else
                                'Set sPASS to NOT ALL
                                Me._PassCount = Strings.NotAllSelected
                        End Select
                    End If
                End If

                'ICMV
                loFilterSingle = TryCast(loDataFilter.FirstOrDefault(Function(item) item.IsApplicable.GetValue AndAlso CompactorFactory.IcmvFilters.Contains(item.Variable.GetValue)), FilterParameterSingle)
                ' ICMV is not fetched by one fixed variable. The first applicable item whose
                ' Variable is in CompactorFactory.IcmvFilters is used. TryCast yields Nothing when
                ' there is no such item or it is not a FilterParameterSingle, and either case
                ' reports the None comparison text.
                If loFilterSingle Is Nothing Then
                    _IcmvMin = Comparison.ToString(eComparison.None)
                    _IcmvMax = Comparison.ToString(eComparison.None)
                Else
                    _IcmvMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        _IcmvMin = IcmvMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    _IcmvMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        _IcmvMax = IcmvMax & " " & loFilterSingle.MaxValue.ToString
                    End If

                End If

                ' Clears the scratch buffers that compaction modes filled, so roller-direction
                ' names do not get mixed with them.
                loCompactionModes.Clear()
                loStringBuilder.Clear()


                'Roller Direction
                loByte = loDataFilter.ItemAsByte(eFilterVariable.RollerDirection)
                ' Uses the same "all" rule as compaction modes (SelectAll or exactly three
                ' values). An empty selection is reported as NotAllSelected here. A missing
                ' parameter leaves Direction as String.Empty.
                If loByte IsNot Nothing Then
                    If loByte.SelectAll.GetValue OrElse loByte.SelectedValues.Length = 3 Then
                        'Set sMC string
                        Me._Direction = Strings.AllSelected
                    ElseIf loByte.SelectedValues.Length = 0 Then
                        Me._Direction = Strings.NotAllSelected
                    Else
                        ' Each selected byte is named through RollerDirection.ToString and
                        ' collected in the shared list, which is then comma-joined into Direction.
                        For Each lyValue As Byte In loByte.SelectedValues.GetValues
                            loCompactionModes.Add(RollerDirection.ToString(lyValue))
                        Next
                        loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                        Me._Direction = loStringBuilder.ToString
                    End If
                End If

                'Percent Air Voids
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.AirVoids)
                ' Air voids and the four dielectric sections below test each bound on its own. A
                ' missing parameter and a None comparison both produce the None comparison text.
                ' Otherwise the bound is the comparison text, a space and the value.
                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                    _AirVoidsMin = loFilterSingle.MinComparison.ToString & " " & loFilterSingle.MinValue.ToString
                Else
                    _AirVoidsMin = Comparison.ToString(eComparison.None)
                End If

                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                    _AirVoidsMax = loFilterSingle.MaxComparison.ToString & " " & loFilterSingle.MaxValue.ToString
                Else
                    _AirVoidsMax = Comparison.ToString(eComparison.None)

                End If

                'Dielectric Constant
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.Dielectric)
                ' Dielectric constant follows the air-voids rules, writing DielectricMin and
                ' DielectricMax.
                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                    _DielectricMin = loFilterSingle.MinComparison.ToString & " " & loFilterSingle.MinValue.ToString
                Else
                    _DielectricMin = Comparison.ToString(eComparison.None)
                End If

                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                    _DielectricMax = loFilterSingle.MaxComparison.ToString & " " & loFilterSingle.MaxValue.ToString
                Else
                    _DielectricMax = Comparison.ToString(eComparison.None)

                End If

                'Density
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.DielectricDensity)
                ' The Density properties are filled from the DielectricDensity variable, using the
                ' same per-bound rule as air voids.
                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                    _DensityMin = loFilterSingle.MinComparison.ToString & " " & loFilterSingle.MinValue.ToString
                Else
                    _DensityMin = Comparison.ToString(eComparison.None)
                End If

                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                    _DensityMax = loFilterSingle.MaxComparison.ToString & " " & loFilterSingle.MaxValue.ToString
                Else
                    _DensityMax = Comparison.ToString(eComparison.None)

                End If

                'Dielectric Height
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.DielectricHeight)
                ' Dielectric height uses the same per-bound rule, filling DielectricHeightMin and
                ' DielectricHeightMax.
                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                    _DielectricHeightMin = loFilterSingle.MinComparison.ToString & " " & loFilterSingle.MinValue.ToString
                Else
                    _DielectricHeightMin = Comparison.ToString(eComparison.None)
                End If

                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                    _DielectricHeightMax = loFilterSingle.MaxComparison.ToString & " " & loFilterSingle.MaxValue.ToString
                Else
                    _DielectricHeightMax = Comparison.ToString(eComparison.None)

                End If

                'Dielectric Quality
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.DielectricQuality)
                ' Dielectric quality uses the same per-bound rule, filling DielectricQualityMin
                ' and DielectricQualityMax.
                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                    _DielectricQualityMin = loFilterSingle.MinComparison.ToString & " " & loFilterSingle.MinValue.ToString
                Else
                    _DielectricQualityMin = Comparison.ToString(eComparison.None)
                End If

                If loFilterSingle IsNot Nothing AndAlso loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                    _DielectricQualityMax = loFilterSingle.MaxComparison.ToString & " " & loFilterSingle.MaxValue.ToString
                Else
                    _DielectricQualityMax = Comparison.ToString(eComparison.None)

                End If

                'Speed
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.Speed)
                ' Speed uses the amplitude pattern: None text when the parameter is missing,
                ' otherwise the comparison text with the value appended when the comparison is not
                ' None.
                If loFilterSingle Is Nothing Then
                    _SpeedMin = Comparison.ToString(eComparison.None)
                    _SpeedMax = Comparison.ToString(eComparison.None)
                Else
                    _SpeedMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        _SpeedMin = SpeedMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    _SpeedMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        _SpeedMax = SpeedMax & " " & loFilterSingle.MaxValue.ToString
                    End If
                End If

                'Impact Count
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.ICImpacts)
                ' Impacts come from the ICImpacts variable and follow the amplitude pattern.
                If loFilterSingle Is Nothing Then
                    _ImpactsMin = Comparison.ToString(eComparison.None)
                    _ImpactsMax = Comparison.ToString(eComparison.None)
                Else
                    _ImpactsMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        _ImpactsMin = ImpactsMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    _ImpactsMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        _ImpactsMax = ImpactsMax & " " & loFilterSingle.MaxValue.ToString
                    End If
                End If

                'Temp Filter
                loFilterSingle = loDataFilter.ItemAsSingle(eFilterVariable.SurfaceTemperature)
                ' The temperature bounds come from the SurfaceTemperature variable and follow the
                ' amplitude pattern.
                If loFilterSingle Is Nothing Then
                    Me._TempMin = Comparison.ToString(eComparison.None)
                    Me._TempMax = Comparison.ToString(eComparison.None)
                Else

                    Me._TempMin = loFilterSingle.MinComparison.ToString()
                    If loFilterSingle.MinComparison.GetValue <> eComparison.None Then
                        Me._TempMin = TempMin & " " & loFilterSingle.MinValue.ToString
                    End If

                    Me._TempMax = loFilterSingle.MaxComparison.ToString()
                    If loFilterSingle.MaxComparison.GetValue <> eComparison.None Then
                        Me._TempMax = TempMax & " " & loFilterSingle.MaxValue.ToString
                    End If
                End If
            Else
                'Set all values to none
                Dim lsNone As String = Comparison.ToString(eComparison.None)
                ' Fallback when no data filter exists or none of its items apply. Range fields get
                ' the None comparison text, computed once into lsNone. The three selection fields
                ' (CompMode, PassCount, Direction) get Strings.None instead.
                _CompMode = Strings.None
                _AirVoidsMin = lsNone
                _AirVoidsMax = lsNone
                _DielectricMin = lsNone
                _DielectricMax = lsNone
                _DensityMin = lsNone
                _DensityMax = lsNone
                _DielectricHeightMin = lsNone
                _DielectricHeightMax = lsNone
                _DielectricQualityMin = lsNone
                _DielectricQualityMax = lsNone
                _AmpMin = lsNone
                _AmpMax = lsNone
                _FreqMin = lsNone
                _FreqMax = lsNone
                _IcmvMin = lsNone
                _IcmvMax = lsNone
                _ImpactsMin = lsNone
                _ImpactsMax = lsNone
                _PassCount = Strings.None
                _Direction = Strings.None
                _SpeedMin = lsNone
                _SpeedMax = lsNone
                _TempMin = lsNone
                _TempMax = lsNone
            End If

            ' Everything that depends on the operation filter is filled only when one was found.
            ' The Else branch sets the header filter fields to None. SensorID, SensorOffset,
            ' Calibration and OperationFilterName are not touched there and stay String.Empty.
            If loOpFilter IsNot Nothing Then
                'Name
                _OperationFilterName = loOpFilter.Name.GetValue


                'Files
                Dim loLookupTable As DynamicTable
                ' The file lookup table maps selected file IDs to keys. GetFileSelections then
                ' resolves those keys in the machine's ImportedFiles to show the file names.
                loLookupTable = aoMachine.LookupTables(eLookupTable.File)
                loFilterInt32 = loOpFilter.DataFilter.ItemAsInt32(eFilterVariable.FileID)
                _Files = GetFileSelections(loLookupTable, loFilterInt32, aoMachine.ImportedFiles)

                'Machines
                loLookupTable = aoMachine.LookupTables(eLookupTable.Machines)
                loFilterInt32 = loOpFilter.DataFilter.ItemAsInt32(eFilterVariable.MachineID)
                ' Machines are shown by their lookup-table text. A Nothing table or filter gives
                ' an empty string.
                _Machines = GetLookupTableSelections(loLookupTable, loFilterInt32)

                'Designs
                loLookupTable = aoMachine.LookupTables(eLookupTable.DesignName)
                loFilterInt32 = loOpFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName)
                ' Designs use the same lookup-table helper as machines.
                _Designs = GetLookupTableSelections(loLookupTable, loFilterInt32)

                'Time Inclusions
                lsSeparator = String.Empty
                ' Only SpecificDate and Range sources count as inclusions. Each one's ToString
                ' text is appended after the separator, so two ranges give "range1" & vbCrLf &
                ' "range2".
                For Each loTimeFilter In loOpFilter.TimeFilters
                    Select Case loTimeFilter.Source.GetValue
                        Case eTimeFilterSource.SpecificDate, eTimeFilterSource.Range
                            _Time = Time & lsSeparator & loTimeFilter.ToString
                            lsSeparator = vbCrLf
                        Case Else
                            'Do nothing
                    End Select
                Next
                ' When no inclusion time filter matched, Time is still String.Empty, and it is
                ' replaced by the None text so the report never shows a blank.
                If String.IsNullOrWhiteSpace(Me.Time) Then
                    _Time = Strings.None
                End If

                'Time Exclusions
                lsSeparator = String.Empty
                ' The exclusion pass works like the inclusion pass but keeps only ExcludeDate and
                ' ExcludeRange sources. The separator is reset first so the first exclusion has no
                ' leading line break.
                For Each loTimeFilter In loOpFilter.TimeFilters
                    Select Case loTimeFilter.Source.GetValue
                        Case eTimeFilterSource.ExcludeDate, eTimeFilterSource.ExcludeRange
                            _TimeExclusions = TimeExclusions & lsSeparator & loTimeFilter.ToString
                            lsSeparator = vbCrLf
                        Case Else
                            'Do nothing
                    End Select
                Next
                ' With no exclusion time filters, TimeExclusions is set to the None text.
                If String.IsNullOrWhiteSpace(Me.TimeExclusions) Then
                    _TimeExclusions = Strings.None
                End If


                'Get Inclusions Location Filter, we should only have one
                loLoc = loOpFilter.LocationFilters.Inclusion()

                'Sensor Location and Offsets
                '
                If Me.MachineCategory = eMachineCategory.DielectricProfiler Then
                    ' Sensor location resolves in this order: a missing parameter gives None,
                    ' SelectAll gives AllSelected, and an empty selection gives NotAllSelected.
                    ' Otherwise every sensor number from 1 to MaxSensorCount must be selected. For
                    ' example, with MaxSensorCount 3 and values {1,3}, sensor 2 is missing, giving
                    ' NotAllSelected. A MaxSensorCount below 1 skips the loop and reports
                    ' AllSelected.
                    loByte = loOpFilter.DataFilter.ItemAsByte(eFilterVariable.SensorLocation)
                    'Set sMC string
                    Dim lbIsAllNotSelected As Boolean
                    If loByte Is Nothing Then
                        _SensorLocation = Strings.None
                    ElseIf loByte.SelectAll.GetValue Then
                        'all option is selected
                        _SensorLocation = Strings.AllSelected
                    ElseIf loByte.SelectedValues.Length = 0 Then
                        'vadidate that we have some sensor selected selected
                        _SensorLocation = Strings.NotAllSelected
                    Else
                        'If we get this far we are ready to check all the sensors assuming this new report 
                        'will support the correct number of sensor for each of the supported machines this
                        'may have to change so the report is always genertic ------> This code is not generic.
                        For i As Integer = 1 To aoMachine.MaxSensorCount
                            ' Sensor numbers are compared as bytes. A MaxSensorCount above 255
                            ' would make Convert.ToByte throw an OverflowException once the loop
                            ' passes 255.
                            If Not loByte.SelectedValues.Contains(Convert.ToByte(i)) Then
                                lbIsAllNotSelected = True
                                Exit For
                            End If
                        Next
                        If lbIsAllNotSelected Then
                            _SensorLocation = Strings.NotAllSelected
                        Else
                            _SensorLocation = Strings.AllSelected
                        End If
                    End If

                    'Sensor ID
                    loLookupTable = aoMachine.LookupTables(eLookupTable.SensorID)
                    ' Sensor IDs are shown by name from the SensorID lookup table. IDs the table
                    ' does not contain are skipped without notice, so values {5,7} with only 5 in
                    ' the table give just 5's name, and no matches give an empty string.
                    loFilterInt32 = loOpFilter.DataFilter.ItemAsInt32(eFilterVariable.SensorID)
                    'Set dSENSOR_ID Text to sSensorID
                    If loFilterInt32 Is Nothing Then
                        _SensorID = Strings.None
                    ElseIf loFilterInt32.SelectAll.GetValue Then
                        'Set sSENSOR_ID to ALL
                        _SensorID = Strings.AllSelected
                    ElseIf Not loFilterInt32.SelectAll.GetValue AndAlso loFilterInt32.SelectedValues.Length = 0 Then
                        'Set sSENSOR_ID to NOT ALL
                        _SensorID = Strings.NotAllSelected
                    Else
                        'Temp Loop Variables
                        loCompactionModes.Clear()
                        loStringBuilder.Clear()
                        For Each lyValue As Integer In loFilterInt32.SelectedValues
                            ' lsKey is shared by both sensor loops and is overwritten on each
                            ' successful lookup. Only successful lookups are added to the list.
                            If loLookupTable.TryGetValue(lyValue, lsKey) Then
                                loCompactionModes.Add(lsKey)
                            End If
                        Next
                        loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                        _SensorID = loStringBuilder.ToString
                    End If

                    'Sensor Offset
                    loLookupTable = aoMachine.LookupTables(eLookupTable.SensorOffset)
                    ' Sensor offsets use the same rules as sensor IDs, reading names from the
                    ' SensorOffset lookup table.
                    loFilterInt32 = loOpFilter.DataFilter.ItemAsInt32(eFilterVariable.SensorOffset)
                    If loFilterInt32 Is Nothing Then
                        _SensorOffset = Strings.None
                    ElseIf loFilterInt32.SelectAll.GetValue Then
                        _SensorOffset = Strings.AllSelected
                    ElseIf Not loFilterInt32.SelectAll.GetValue AndAlso loFilterInt32.SelectedValues.Length = 0 Then
                        _SensorOffset = Strings.NotAllSelected
                    Else
                        'Temp Loop Variables
                        loCompactionModes.Clear()
                        loStringBuilder.Clear()
                        For Each lyValue As Integer In loFilterInt32.SelectedValues
                            If loLookupTable.TryGetValue(lyValue, lsKey) Then
                                loCompactionModes.Add(lsKey)
                            End If
                        Next
                        loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                        _SensorOffset = loStringBuilder.ToString
                    End If

                    ' Calibration is NoneSelected with no function selections. It is the function
                    ' filter's name when there is exactly one selection and its key exists in the
                    ' machine's FunctionFilters. With two or more selections, or an unknown key,
                    ' it stays String.Empty.
                    If loOpFilter.FunctionSelections.Count = 0 Then
                        _Calibration = Strings.NoneSelected

                    ElseIf loOpFilter.FunctionSelections.Count = 1 Then
                        Dim loFunctionFilter As FunctionFilter = Nothing

                        If aoMachine.FilterLibrary.FunctionFilters.TryGetValue(loOpFilter.FunctionSelections(0).FunctionKey.GetValue, loFunctionFilter) Then
                            _Calibration = loFunctionFilter.Name.GetValue
                        End If

                    End If
                ElseIf Me.MachineCategory = eMachineCategory.PavingThermalProfiler Then
                    '-----------------------------------------------------------------
                    'Get Edge Filtering
                    '-----------------------------------------------------------------
                    'This work a little different than agg because for pavers we want 
                    'to check the select all flag and not the selected values so lets 
                    'use another byte because I do not want to mess with the agg code.

                    loByte = loOpFilter.DataFilter.ItemAsByte(eFilterVariable.SensorLocation)
                    'Set sMC string
                    Dim lbIsAllNotSelected As Boolean
                    ' The paving branch repeats the dielectric sensor-location rules exactly,
                    ' including the 1-to-MaxSensorCount check. Other machine categories leave
                    ' SensorLocation and EdgeFilter as String.Empty.
                    If loByte Is Nothing Then
                        _SensorLocation = Strings.None
                    ElseIf loByte.SelectAll.GetValue Then
                        'all option is selected
                        _SensorLocation = Strings.AllSelected
                    ElseIf loByte.SelectedValues.Length = 0 Then
                        'vadidate that we have some sensor selected selected
                        _SensorLocation = Strings.NotAllSelected
                    Else
                        'If we get this far we are ready to check all the sensors assuming this new report 
                        'will support the correct number of sensor for each of the supported machines this
                        'may have to change so the report is always genertic ------> This code is not generic.
                        For i As Integer = 1 To aoMachine.MaxSensorCount
                            If Not loByte.SelectedValues.Contains(Convert.ToByte(i)) Then
                                lbIsAllNotSelected = True
                                Exit For
                            End If
                        Next
                        If lbIsAllNotSelected Then
                            _SensorLocation = Strings.NotAllSelected
                        Else
                            _SensorLocation = Strings.AllSelected
                        End If
                    End If

                    '-----------------------------------------------------------------
                    'Get Edge Filtering
                    '-----------------------------------------------------------------
                    loFilter = loOpFilter.DataFilter.Parameter(eFilterVariable.ColdEdgeAndBracket)
                    ' The cold-edge parameter is fetched through the general Parameter accessor
                    ' and cast with DirectCast. A parameter of any other type than ColdEdgeFilter
                    ' would throw InvalidCastException. The Exclude method maps to "No" and any
                    ' other method maps to "Yes".
                    If loFilter Is Nothing Then
                        _EdgeFilter = Strings.None
                    Else
                        If DirectCast(loFilter, ColdEdgeFilter).Method.GetValue = eColdEdgeFilterMethod.Exclude Then
                            'Edge filtering is set to no
                            _EdgeFilter = "No"
                        Else
                            'Edge filtering is set to yes
                            _EdgeFilter = "Yes"
                        End If

                    End If

                End If


            Else
                ' No operation filter means no file, machine, design, time, sensor or edge
                ' selections, so each shows the None text. ExclusionName starts as the literal
                ' "No".
                _Files = Strings.None
                _Machines = Strings.None
                _Designs = Strings.None
                _Time = Strings.None
                _TimeExclusions = Strings.None
                _SensorLocation = Strings.None
                _EdgeFilter = Strings.None
                _ExclusionName = lsNo
            End If

            'Location Inclusion
            '
            If loLoc Is Nothing OrElse loLoc.Source.GetValue = eLocationFilterSource.None Then
                ' Location inclusion is skipped when there is no inclusion filter or its source is
                ' None. All twelve location fields then show the None text.
                _LocSource = Strings.None
                _LocAlignmentFile = Strings.None
                _LocAlignment = Strings.None
                _LocLine = Strings.None
                _LocNorthings = Strings.None
                _LocEastings = Strings.None

                _LocOffsetStartRegion = Strings.None
                _LocOffsetStartStation = Strings.None
                _LocOffsetStopRegion = Strings.None
                _LocOffsetStopStation = Strings.None
                _LocOffsetNear = Strings.None
                _LocOffsetFar = Strings.None
            Else

                Dim loAlignFile As AlignmentFile = Nothing
                Dim loAlign As Alignment = Nothing
                Dim loLine As Line = Nothing

                ' The source text is always reported. The remaining location fields depend on
                ' whether the source is Custom.
                _LocSource = loLoc.Source.ToString

                ' A custom location has no alignment, line, offsets or stations. The coordinate
                ' fields show the literal "Custom" instead of converted values.
                If loLoc.Source.GetValue = eLocationFilterSource.Custom Then
                    _LocAlignmentFile = Strings.None
                    _LocAlignment = Strings.None
                    _LocLine = Strings.None
                    _LocOffsetNear = Strings.None
                    _LocOffsetFar = Strings.None
                    _LocNorthings = "Custom"
                    _LocEastings = "Custom"
                    _LocOffsetStartRegion = Strings.None
                    _LocOffsetStartStation = Strings.None
                    _LocOffsetStopRegion = Strings.None
                    _LocOffsetStopStation = Strings.None
                Else
                    ' The alignment file, alignment and line lookups form a chain: each one
                    ' searches inside the previous result. If one lookup fails, the later ones are
                    ' skipped, and their properties keep String.Empty rather than the None text.
                    If aoProject.AlignmentFiles.TryGetValue(loLoc.AlignmentFileKey.GetValue, loAlignFile) Then
                        _LocAlignmentFile = loAlignFile.Name.GetValue
                    End If

                    If loAlignFile IsNot Nothing AndAlso loAlignFile.Alignments.TryGetValue(loLoc.AlignmentKey.GetValue, loAlign) Then
                        _LocAlignment = loAlign.Name.GetValue
                    End If

                    If loAlign IsNot Nothing AndAlso loAlign.GeometryCollection.TryGetValue(loLoc.LineKey.GetValue, loLine) Then
                        _LocLine = loLine.Name.GetValue
                    End If

                    ' Near and far offsets are reported only for the Offset source. Every other
                    ' non-custom source shows None for both.
                    If loLoc.Source.GetValue = eLocationFilterSource.Offset Then
                        _LocOffsetFar = loLoc.OffsetStart.ToString
                        _LocOffsetNear = loLoc.OffsetStop.ToString
                    Else
                        _LocOffsetFar = Strings.None
                        _LocOffsetNear = Strings.None
                    End If

                    ' When coordinates are used, region and station text is None. When stationing
                    ' is used, it is looked up below. When neither flag is set, the four region
                    ' and station fields keep String.Empty.
                    If loLoc.OffsetUseCoordinates.GetValue Then
                        _LocOffsetStartRegion = Strings.None
                        _LocOffsetStartStation = Strings.None
                        _LocOffsetStopRegion = Strings.None
                        _LocOffsetStopStation = Strings.None
                    ElseIf loLoc.OffsetUseStationing.GetValue Then

                        Dim loRegion As StationRegion = Nothing

                        'Stationing
                        '
                        If loAlign IsNot Nothing AndAlso loAlign.StationRegions.TryGetValue(loLoc.OffsetStartRegionKey.GetValue, loRegion) Then
                            _LocOffsetStartRegion = loRegion.Name.GetValue
                            ' A start region is shown only if the alignment exists and contains
                            ' the region key. The station value is formatted by
                            ' ReportUtils.ToStationString using the project's station interval.
                            _LocOffsetStartStation = ReportUtils.ToStationString(loLoc.OffsetStartStation.GetValue, aoProject.StationInterval.GetValue)
                        Else
                            _LocOffsetStartRegion = Strings.None
                            _LocOffsetStartStation = Strings.None
                        End If
                        If loAlign IsNot Nothing AndAlso loAlign.StationRegions.TryGetValue(loLoc.OffsetStopRegionKey.GetValue, loRegion) Then
                            ' The stop region and station follow the same lookup as the start,
                            ' with None for both when the region is not found.
                            _LocOffsetStopRegion = loRegion.Name.GetValue
                            _LocOffsetStopStation = ReportUtils.ToStationString(loLoc.OffsetStopStation.GetValue, aoProject.StationInterval.GetValue)
                        Else
                            _LocOffsetStopRegion = Strings.None
                            _LocOffsetStopStation = Strings.None
                        End If

                    End If

                    'Northings & Eastings
                    '
                    Dim loSrsIn As SpatialReferenceSystem = loLoc.SpatialReference

                    'Convert the Location to the Report Primary SRS
                    Dim loSrsOut As SpatialReferenceSystem
                    ' Definition points are stored in the filter's own SRS. They are converted to
                    ' the project's primary display SRS so the report shows them in the same
                    ' system as the rest of the project.
                    loSrsOut = aoProject.DisplaySRS.PrimarySRS

                    Dim loResults As ArrayResult
                    ' Eastings and northings are converted together as parallel arrays. If the
                    ' result is not Success, LocEastings and LocNorthings keep String.Empty.
                    loResults = Norrilia.Common.Utils.ConvertLocations(loLoc.DefinitionEastings.GetValues, loLoc.DefinitionNorthings.GetValues, loSrsIn, loSrsOut)

                    If loResults.Result = eConversionResult.Success Then

                        loCompactionModes.Clear()
                        loStringBuilder.Clear()

                        ' Each converted X value is formatted with the current culture and
                        ' comma-joined. Two values 1000.5 and 1002 give "1000.5,1002" in a culture
                        ' that uses "." as the decimal separator.
                        For Each lyValue In loResults.X
                            loCompactionModes.Add(lyValue.ToString(CultureInfo.CurrentCulture))
                        Next
                        ' A successful conversion that returned no points is shown as NoneItem
                        ' instead of a blank.
                        If loCompactionModes.Count = 0 Then
                            _LocEastings = Strings.NoneItem
                        Else
                            loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                            _LocEastings = loStringBuilder.ToString
                        End If

                        loCompactionModes.Clear()
                        loStringBuilder.Clear()

                        ' The northings are built the same way from loResults.Y, after clearing
                        ' the scratch buffers the eastings used.
                        For Each lyValue In loResults.Y
                            loCompactionModes.Add(lyValue.ToString(CultureInfo.CurrentCulture))
                        Next
                        If loCompactionModes.Count = 0 Then
                            _LocNorthings = Strings.NoneItem
                        Else
                            loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                            _LocNorthings = loStringBuilder.ToString
                        End If

                    End If

                End If

            End If

            'Exclusions
            '
            ' A group without an operation filter has no exclusions (and keeps ExclusionName "No").
            Dim loExcls As IEnumerable(Of LocationFilter) = If(loOpFilter?.LocationFilters.Exclusions, Enumerable.Empty(Of LocationFilter)())
            ' The null-conditional operator yields Nothing when loOpFilter is Nothing, and If
            ' swaps that for an empty sequence, so Any can always be called safely. When there are
            ' no exclusions, every exclusion field is set to None, except the name, which depends
            ' on whether an operation filter exists.
            If Not loExcls.Any Then
                _ExclusionName = If(loOpFilter Is Nothing, lsNo, Strings.None)
                _ExclusionSource = Strings.None
                _ExclusionOffsetStartRegion = Strings.None
                _ExclusionOffsetStartStation = Strings.None
                _ExclusionOffsetStopRegion = Strings.None
                _ExclusionOffsetStopStation = Strings.None
                _ExclusionAlignmentFile = Strings.None
                _ExclusionAlignment = Strings.None
                _ExclusionLine = Strings.None
                _ExclusionLine = Strings.None
                _ExclusionNorthings = Strings.None
                _ExclusionEastings = Strings.None
                _ExclusionOffsetNear = Strings.None
                _ExclusionOffsetFar = Strings.None
            Else
                ' These lookup results are declared once for all exclusions and are not reset at
                ' the start of each iteration.
                Dim loAlignFile As AlignmentFile = Nothing
                Dim loAlign As Alignment = Nothing
                Dim loLine As Line = Nothing

                lsSeparator = String.Empty
                ' Each exclusion appends its values to the same properties after the current
                ' separator, so field values line up by line with ExclusionName. For example,
                ' exclusions named A and B give ExclusionName "A" & vbCrLf & "B". A field whose
                ' lookup fails gets nothing appended for that exclusion.
                For Each loExcl As LocationFilter In loExcls
                    _ExclusionName = ExclusionName & lsSeparator & loExcl.Name.GetValue
                    _ExclusionSource = ExclusionSource & lsSeparator & loExcl.Source.ToString

                    ' A custom exclusion appends None for its alignment, line and offsets, and the
                    ' literal "Custom" for both coordinate fields.
                    If loExcl.Source.GetValue = eLocationFilterSource.Custom Then
                        _ExclusionAlignmentFile = ExclusionAlignmentFile & lsSeparator & Strings.None
                        _ExclusionAlignment = ExclusionAlignment & lsSeparator & Strings.None
                        _ExclusionLine = ExclusionLine & lsSeparator & Strings.None
                        _ExclusionOffsetNear = ExclusionOffsetNear & lsSeparator & Strings.None
                        _ExclusionOffsetFar = ExclusionOffsetFar & lsSeparator & Strings.None
                        _ExclusionOffsetStartRegion = Strings.None
                        _ExclusionOffsetStartStation = Strings.None
                        _ExclusionOffsetStopRegion = Strings.None
                        _ExclusionOffsetStopStation = Strings.None
                        _ExclusionNorthings = ExclusionNorthings & lsSeparator & "Custom"
                        _ExclusionEastings = ExclusionEastings & lsSeparator & "Custom"
                    Else
                        ' The same file, alignment and line lookup chain used for the inclusion
                        ' runs here, appending each found name after the separator.
                        If aoProject.AlignmentFiles.TryGetValue(loExcl.AlignmentFileKey.GetValue, loAlignFile) Then
                            _ExclusionAlignmentFile = ExclusionAlignmentFile & lsSeparator & loAlignFile.Name.GetValue
                        End If

                        If loAlignFile IsNot Nothing AndAlso loAlignFile.Alignments.TryGetValue(loExcl.AlignmentKey.GetValue, loAlign) Then
                            _ExclusionAlignment = ExclusionAlignment & lsSeparator & loAlign.Name.GetValue
                        End If

                        If loAlign IsNot Nothing AndAlso loAlign.GeometryCollection.TryGetValue(loExcl.LineKey.GetValue, loLine) Then
                            _ExclusionLine = ExclusionLine & lsSeparator & loLine.Name.GetValue
                        End If

                        ' Only Offset-source exclusions contribute offset values. Other sources
                        ' append None, which keeps the offset lines matched to the exclusion list.
                        If loExcl.Source.GetValue = eLocationFilterSource.Offset Then
                            _ExclusionOffsetFar = ExclusionOffsetFar & lsSeparator & loExcl.OffsetStart.ToString
                            _ExclusionOffsetNear = ExclusionOffsetNear & lsSeparator & loExcl.OffsetStop.ToString
                        Else
                            _ExclusionOffsetFar = ExclusionOffsetFar & lsSeparator & Strings.None
                            _ExclusionOffsetNear = ExclusionOffsetNear & lsSeparator & Strings.None

                        End If

                        If loExcl.OffsetUseCoordinates.GetValue Then
                            _ExclusionOffsetStartRegion = Strings.None
                            _ExclusionOffsetStartStation = Strings.None
                            _ExclusionOffsetStopRegion = Strings.None
                            _ExclusionOffsetStopStation = Strings.None
                        ElseIf loExcl.OffsetUseStationing.GetValue Then
                            Dim loRegion As StationRegion = Nothing

                            'Stations, we need to check to see if we can find a region to display.
                            '

                            If loAlign IsNot Nothing AndAlso loAlign.StationRegions.TryGetValue(loExcl.OffsetStartRegionKey.GetValue, loRegion) Then
                                ' Station text is appended only when the alignment and the start
                                ' region are both found. Otherwise None is appended to both the
                                ' region and station fields.
                                _ExclusionOffsetStartRegion = ExclusionOffsetStartRegion & lsSeparator & loRegion.Name.GetValue
                                _ExclusionOffsetStartStation = ExclusionOffsetStartStation & lsSeparator & ReportUtils.ToStationString(loExcl.OffsetStartStation.GetValue, aoProject.StationInterval.GetValue)
                            Else
                                _ExclusionOffsetStartRegion = ExclusionOffsetStartRegion & lsSeparator & Strings.None
                                _ExclusionOffsetStartStation = ExclusionOffsetStartStation & lsSeparator & Strings.None
                            End If

                            ' The stop region and station are appended with the same found-or-None
                            ' rule as the start.
                            If loAlign IsNot Nothing AndAlso loAlign.StationRegions.TryGetValue(loExcl.OffsetStopRegionKey.GetValue, loRegion) Then
                                _ExclusionOffsetStopRegion = ExclusionOffsetStopRegion & lsSeparator & loRegion.Name.GetValue
                                _ExclusionOffsetStopStation = ExclusionOffsetStopStation & lsSeparator & ReportUtils.ToStationString(loExcl.OffsetStopStation.GetValue, aoProject.StationInterval.GetValue)
                            Else
                                _ExclusionOffsetStopRegion = ExclusionOffsetStopRegion & lsSeparator & Strings.None
                                _ExclusionOffsetStopStation = ExclusionOffsetStopStation & lsSeparator & Strings.None
                            End If
                        End If

                        'Northings & Eastings
                        '
                        Dim loSrsIn As SpatialReferenceSystem = loExcl.SpatialReference

                        'Convert the Location to the Report Primary SRS
                        Dim loSrsOut As SpatialReferenceSystem
                        loSrsOut = aoProject.DisplaySRS.PrimarySRS

                        Dim loResults As ArrayResult
                        ' Each exclusion's definition points are converted to the project's
                        ' primary display SRS on their own. A failed conversion appends nothing to
                        ' ExclusionEastings or ExclusionNorthings for that exclusion.
                        loResults = Norrilia.Common.Utils.ConvertLocations(loExcl.DefinitionEastings.GetValues, loExcl.DefinitionNorthings.GetValues, loSrsIn, loSrsOut)

                        If loResults.Result = eConversionResult.Success Then

                            loCompactionModes.Clear()
                            loStringBuilder.Clear()

                            For Each lyValue In loResults.X
                                loCompactionModes.Add(lyValue.ToString(CultureInfo.CurrentCulture))
                            Next
                            If loCompactionModes.Count = 0 Then
                                ' An exclusion whose conversion succeeded but returned no points
                                ' appends NoneItem, so its line is still present.
                                _ExclusionEastings = ExclusionEastings & lsSeparator & Strings.NoneItem
                            Else
                                loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                                _ExclusionEastings = ExclusionEastings & lsSeparator & loStringBuilder.ToString
                            End If

                            loCompactionModes.Clear()
                            loStringBuilder.Clear()

                            For Each lyValue In loResults.Y
                                loCompactionModes.Add(lyValue.ToString(CultureInfo.CurrentCulture))
                            Next
                            If loCompactionModes.Count = 0 Then
                                _ExclusionNorthings = ExclusionNorthings & lsSeparator & Strings.NoneItem
                            Else
                                loStringBuilder.Append(String.Join(",", loCompactionModes.ToArray))
                                _ExclusionNorthings = ExclusionNorthings & lsSeparator & loStringBuilder.ToString
                            End If


                        End If

                    End If

                    ' Set after the first exclusion is processed, so each following exclusion
                    ' starts on a new line in every appended field.
                    lsSeparator = vbCrLf
                Next
            End If

            'Extra Op Filter
            If aoGroup.IsGenerated Then
                ' ExtraOpFilter is "Yes" only for a generated group that has more than one
                ' operation filter key. A single key, or a group that was not generated, gives
                ' "No".
                If aoGroup.OperationFilterKeys.Length > 1 Then
                    _ExtraOpFilter = "Yes"
                Else
                    _ExtraOpFilter = "No"
                End If
            Else
                _ExtraOpFilter = "No"
            End If

            ' Marks the report as complete. This line is reached only through the main branch,
            ' after every section has run.
            _IsValid = True
        End If

    End Sub
#End Region
#Region " Header and Filter Properties "
    ''' <summary>
    ''' Turns an Int32 selection into display text using the table's names. A Nothing table or
    ''' filter gives "". SelectAll gives AllSelected, and an empty selection gives NotAllSelected.
    ''' One or two selections are shown by name, with "" if any name is missing. For example, with
    ''' table {1:A, 2:B, 3:C}, the selection {1,2} gives "A,B".
    ''' </summary>
    Public Shared Function GetLookupTableSelections(ByVal aLookupTable As DynamicTable, ByVal aFilter As FilterParameterInt32) As String
        'This routine is used to return the Text to be displayed for a specific Int32 based filter
        ' given the filter and the lookup table
        If aLookupTable Is Nothing OrElse aFilter Is Nothing Then
            Return ""
        End If

        Dim lsRetVal As String = ""
        Dim lbSelectAll As Boolean = aFilter.SelectAll.GetValue

        If aFilter.SelectAll.GetValue Then
            lsRetVal = Strings.AllSelected
        ElseIf aFilter.SelectedValues.Length = 0 Then
            lsRetVal = Strings.NotAllSelected

        ElseIf aFilter.SelectedValues.Length = 1 Then
            ' A single selected ID that is not in the table gives an empty string, not the None
            ' text.
            Dim lsValue = ""
            If aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(0), lsValue) Then
                lsRetVal = lsValue
            Else
                lsRetVal = ""
            End If

        ElseIf aFilter.SelectedValues.Length = 2 Then
            ' With exactly two IDs, both must resolve or the result is "". The names are joined
            ' with a bare comma in selection order.
            Dim lsItem1 As String = ""
            Dim lsItem2 As String = ""

            If aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(0), lsItem1) AndAlso
               aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(1), lsItem2) Then
                lsRetVal = String.Format("{0},{1}", lsItem1, lsItem2)
            Else

                lsRetVal = ""
            End If

        ElseIf aLookupTable.Count > aFilter.SelectedValues.Length Then
            ' For three or more selected IDs, a table with more entries than selections cannot be
            ' fully covered, so the result is NotAllSelected without checking individual IDs.
            lsRetVal = Strings.NotAllSelected
        ElseIf aLookupTable.Count <= aFilter.SelectedValues.Length Then
            ' Otherwise every table key must appear among the selections. With table {1,2,3}, the
            ' selection {1,2,3} gives AllSelected. The selection {1,2,4} misses key 3, which gives
            ' NotAllSelected. Extra selected IDs that are not in the table are ignored.
            Dim lbNotAll As Boolean = False
            For Each lyKey As Integer In aLookupTable.Keys
                If aFilter.SelectedValues.IndexOf(lyKey) = -1 Then
                    lbNotAll = True
                    Exit For
                End If
            Next
            If lbNotAll Then
                lsRetVal = Strings.NotAllSelected
            Else
                lsRetVal = Strings.AllSelected
            End If
        End If

        Return lsRetVal
    End Function

    ''' <summary>
    ''' Works like GetLookupTableSelections, but each name takes two steps. The lookup table turns a
    ''' selected ID into a key, and aImportedFiles turns that key into an ImportedFile whose Name is
    ''' shown. aImportedFiles is not checked for Nothing, and it is used whenever exactly one or two
    ''' files are selected.
    ''' </summary>
    Public Shared Function GetFileSelections(ByVal aLookupTable As DynamicTable, ByVal aFilter As FilterParameterInt32, ByVal aImportedFiles As ImportedFileCollection) As String
        'This routine is used to return the Text to be displayed for a specific Int32 based filter
        ' given the filter and the lookup table
        If aLookupTable Is Nothing OrElse aFilter Is Nothing Then
            Return ""
        End If

        Dim lsRetVal As String = ""
        Dim lbSelectAll As Boolean = aFilter.SelectAll.GetValue

        If aFilter.SelectAll.GetValue Then
            lsRetVal = Strings.AllSelected
        ElseIf aFilter.SelectedValues.Length = 0 Then
            lsRetVal = Strings.NotAllSelected

        ElseIf aFilter.SelectedValues.Length = 1 Then
            Dim lsValue = ""
            ' If either the ID or the resulting key is missing, the result is "", even though the
            ' ID exists in the filter.
            Dim loFile As ImportedFile = Nothing
            If aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(0), lsValue) AndAlso
               aImportedFiles.TryGetValue(lsValue, loFile) Then
                lsRetVal = loFile.Name.GetValue
            Else
                lsRetVal = ""
            End If

        ElseIf aFilter.SelectedValues.Length = 2 Then
            Dim lsItem1 As String = ""
            Dim lsItem2 As String = ""
            Dim loFile1 As ImportedFile = Nothing
            Dim loFile2 As ImportedFile = Nothing

            ' All four lookups must succeed for the two file names to be shown. A failure at any
            ' step gives "".
            If aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(0), lsItem1) AndAlso aImportedFiles.TryGetValue(lsItem1, loFile1) AndAlso
               aLookupTable.TryGetValue(aFilter.SelectedValues.GetValue(1), lsItem2) AndAlso aImportedFiles.TryGetValue(lsItem2, loFile2) Then
                lsRetVal = String.Format("{0},{1}", loFile1.Name.GetValue, loFile2.Name.GetValue)
            Else

                lsRetVal = ""
            End If

        ElseIf aLookupTable.Count > aFilter.SelectedValues.Length Then
            lsRetVal = Strings.NotAllSelected
        ElseIf aLookupTable.Count <= aFilter.SelectedValues.Length Then
            Dim lbNotAll As Boolean = False
            ' The all-selected test compares only IDs against the lookup table. It does not check
            ' that each file is still present in aImportedFiles.
            For Each lyKey As Integer In aLookupTable.Keys
                If aFilter.SelectedValues.IndexOf(lyKey) = -1 Then
                    lbNotAll = True
                    Exit For
                End If
            Next
            If lbNotAll Then
                lsRetVal = Strings.NotAllSelected
            Else
                lsRetVal = Strings.AllSelected
            End If
        End If

        Return lsRetVal
    End Function
#End Region

#Region " Header Properties "
    ''' <summary>
    ''' Copied from aoMachine.Category only when the main branch runs. It selects the dielectric or
    ''' paving sensor section.
    ''' </summary>
    Public ReadOnly Property MachineCategory As Readers.eMachineCategory

    ''' <summary>
    ''' Gets the date and time of the export.
    ''' </summary>
    Public ReadOnly Property ExportDate As String = String.Empty

    ''' <summary>
    ''' Gets the product version string.
    ''' </summary>
    Public ReadOnly Property NorriliaVersion As String = String.Empty

    ''' <summary>
    ''' Gets the name of the project file.
    ''' </summary>
    ''' <returns>The name of the project file</returns>
    Public ReadOnly Property ProjectFileName As String = String.Empty

    ''' <summary>
    ''' Gets the Name of the group.
    ''' </summary>
    Public ReadOnly Property GroupName As String = String.Empty

    ''' <summary>
    ''' Gets the name of the operation filter.
    ''' </summary>
    Public ReadOnly Property OperationFilterName As String = String.Empty

    ''' <summary>
    ''' Gets the Name of the generator that created the operation filter.
    ''' </summary>
    Public ReadOnly Property GeneratorName As String = String.Empty

#End Region

#Region " General Filter Properties "
    ''' <summary>
    ''' The range-filter texts below hold the comparison text, optionally followed by a space and
    ''' the value, or the None comparison text. They stay String.Empty only when the constructor did
    ''' not fill them.
    ''' </summary>
    Public ReadOnly Property AirVoidsMin As String = String.Empty
    Public ReadOnly Property AirVoidsMax As String = String.Empty
    Public ReadOnly Property DielectricMin As String = String.Empty
    Public ReadOnly Property DielectricMax As String = String.Empty
    Public ReadOnly Property DensityMin As String = String.Empty
    Public ReadOnly Property DensityMax As String = String.Empty

    Public ReadOnly Property DielectricHeightMin As String = String.Empty
    Public ReadOnly Property DielectricHeightMax As String = String.Empty
    Public ReadOnly Property DielectricQualityMin As String = String.Empty
    Public ReadOnly Property DielectricQualityMax As String = String.Empty

    Public ReadOnly Property AmpMin As String = String.Empty
    Public ReadOnly Property AmpMax As String = String.Empty

    ''' <summary>
    ''' Either AllSelected, AllUnselected, a comma list of mode names, Strings.None when no data
    ''' filter applied, or String.Empty when the parameter was missing.
    ''' </summary>
    Public ReadOnly Property CompMode As String = String.Empty
    Public ReadOnly Property FreqMin As String = String.Empty
    Public ReadOnly Property FreqMax As String = String.Empty
    ''' <summary>
    ''' Holds one of AllSelected, AllUnselected, NotAllSelected, Strings.Pass with a single value,
    ''' or Strings.None.
    ''' </summary>
    Public ReadOnly Property PassCount As String = String.Empty
    Public ReadOnly Property IcmvMin As String = String.Empty
    Public ReadOnly Property IcmvMax As String = String.Empty
    ''' <summary>
    ''' Holds AllSelected, NotAllSelected, a comma list of direction names, or Strings.None.
    ''' </summary>
    Public ReadOnly Property Direction As String = String.Empty
    Public ReadOnly Property SpeedMin As String = String.Empty
    Public ReadOnly Property SpeedMax As String = String.Empty
    Public ReadOnly Property ImpactsMin As String = String.Empty
    Public ReadOnly Property ImpactsMax As String = String.Empty
    Public ReadOnly Property TempMin As String = String.Empty
    Public ReadOnly Property TempMax As String = String.Empty

#End Region

#Region " Header Filter Properties "
    ''' <summary>
    ''' Files, Machines and Designs come from the selection helpers, so an unresolved single or
    ''' double selection shows as an empty string.
    ''' </summary>
    Public ReadOnly Property Files As String = String.Empty
    Public ReadOnly Property Machines As String = String.Empty
    Public ReadOnly Property Designs As String = String.Empty
    ''' <summary>
    ''' Time and TimeExclusions hold one time filter per line, separated by vbCrLf, or the None text
    ''' when there are none.
    ''' </summary>
    Public ReadOnly Property Time As String = String.Empty
    Public ReadOnly Property TimeExclusions As String = String.Empty
#End Region

#Region " Location Filter Properties "
    ''' <summary>
    ''' Describes the single inclusion location filter. When its source is None or there is no
    ''' operation filter, every field here is the None text.
    ''' </summary>
    Public ReadOnly Property LocSource As String = String.Empty
    Public ReadOnly Property LocAlignmentFile As String = String.Empty
    Public ReadOnly Property LocAlignment As String = String.Empty
    Public ReadOnly Property LocLine As String = String.Empty
    Public ReadOnly Property LocOffsetNear As String = String.Empty
    Public ReadOnly Property LocOffsetFar As String = String.Empty

    ''' <summary>
    ''' Region and station text is filled only for stationing-based, non-custom locations whose
    ''' region is found. It is None for coordinate-based ones.
    ''' </summary>
    Public ReadOnly Property LocOffsetStartRegion As String = String.Empty
    Public ReadOnly Property LocOffsetStartStation As String = String.Empty
    Public ReadOnly Property LocOffsetStopRegion As String = String.Empty
    Public ReadOnly Property LocOffsetStopStation As String = String.Empty

    ''' <summary>
    ''' Comma-joined coordinates converted to the project's primary display SRS, or "Custom" for a
    ''' custom source, or NoneItem when the conversion returned no points.
    ''' </summary>
    Public ReadOnly Property LocNorthings As String = String.Empty
    Public ReadOnly Property LocEastings As String = String.Empty

#End Region

#Region " Exclusions Filter Properties "

    ''' <summary>
    ''' Each exclusion property holds one line per exclusion, separated by vbCrLf and aligned with
    ''' ExclusionName when every lookup for that exclusion succeeded.
    ''' </summary>
    Public ReadOnly Property ExclusionName As String = String.Empty
    Public ReadOnly Property ExclusionSource As String = String.Empty
    Public ReadOnly Property ExclusionAlignmentFile As String = String.Empty
    Public ReadOnly Property ExclusionAlignment As String = String.Empty
    Public ReadOnly Property ExclusionLine As String = String.Empty
    Public ReadOnly Property ExclusionOffsetNear As String = String.Empty
    Public ReadOnly Property ExclusionOffsetFar As String = String.Empty

    Public ReadOnly Property ExclusionOffsetStartRegion As String = String.Empty
    Public ReadOnly Property ExclusionOffsetStartStation As String = String.Empty
    Public ReadOnly Property ExclusionOffsetStopRegion As String = String.Empty
    Public ReadOnly Property ExclusionOffsetStopStation As String = String.Empty
    Public ReadOnly Property ExclusionNorthings As String = String.Empty
    Public ReadOnly Property ExclusionEastings As String = String.Empty

#End Region

#Region " Extra Op Filter Property "
    ''' <summary>
    ''' Holds only "Yes" or "No", set for every completed report.
    ''' </summary>
    Public ReadOnly Property ExtraOpFilter As String = String.Empty
#End Region

#Region " Sensor Location File Properties "
    ''' <summary>
    ''' SensorLocation is set for dielectric and paving machines. SensorID and SensorOffset are set
    ''' only for dielectric machines.
    ''' </summary>
    Public ReadOnly Property SensorLocation As String = String.Empty
    Public ReadOnly Property SensorID As String = String.Empty
    Public ReadOnly Property SensorOffset As String = String.Empty
#End Region

#Region " Calibrtion Filter Property "
    ''' <summary>
    ''' Set only for dielectric machines: NoneSelected, a single function filter name, or
    ''' String.Empty.
    ''' </summary>
    Public ReadOnly Property Calibration As String = String.Empty
#End Region
#Region "Edge Filter Property"
    ''' <summary>
    ''' Set only for paving machines or when there is no operation filter. It holds "Yes", "No" or
    ''' the None text.
    ''' </summary>
    Public ReadOnly Property EdgeFilter As String = String.Empty
#End Region

#Region " MapperBerm Filter Property"
    Public ReadOnly Property SublotLength As String = String.Empty
#End Region

End Class
