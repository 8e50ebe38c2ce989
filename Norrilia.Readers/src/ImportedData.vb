' Holds the data sources and tagged array blocks read from an export, and finds named blocks
' across the sources. The scalar lookup and the two single-array lookups scan DataSources in
' insertion order and take the first source that holds the block. The list lookup collects every
' match instead. If there is no exact match, it falls back to "#"-suffixed arrays ordered by each
' source's "index" scalar. If there are several matches, it rejects them unless each source has a
' distinct measurement name. AddValues appends incoming values by tag to the typed lists in
' DataBlockArrays.
Imports System.Collections.ObjectModel

Imports TaggedDataStorage

Imports LORDATIX.Collections

' Container for the data exported by a PAVE device.
Friend NotInheritable Class ImportedData

#Region " Public Properties "
    ''' <summary>A list of the data sources in this export.</summary>
    Friend ReadOnly Property DataSources() As Collection(Of ImportedDataSource)
        Get
            Return _DataSources
        End Get
    End Property

    ''' <summary>The array data blocks, by their tag.</summary>
    Friend ReadOnly Property DataBlockArrays() As Dictionary(Of Short, ImportedDataBlockArray)
        Get
            Return _DataBlockArrays
        End Get
    End Property
#End Region

#Region " Constructor "
    ' Initializes a new instance.
    Public Sub New()
        ' Both collections are created here and assigned nowhere else, so the read-only properties
        ' never return Nothing.
        _DataSources = New Collection(Of ImportedDataSource)
        _DataBlockArrays = New Dictionary(Of Short, ImportedDataBlockArray)()
    End Sub
#End Region

#Region " Public Methods "
    ' Gathers data from the data blocks (Scalars)
    Friend Sub GatherScalarData(ByVal asBlockName As String, ByRef aoSource As ImportedDataSource, ByRef aoBlock As ImportedDataBlockScalar)
        ' Both outputs are reset first, so when no source holds the block the caller gets Nothing
        ' for each rather than stale references.
        aoSource = Nothing
        aoBlock = Nothing
        For Each loCurrentSource As ImportedDataSource In DataSources
            ' The first source in DataSources order that returns a block for this name wins, and
            ' later sources are not consulted.
            aoBlock = loCurrentSource(asBlockName)
            If Not aoBlock Is Nothing Then
                aoSource = loCurrentSource
                Exit For
            End If
        Next
    End Sub

    ' Gathers data from the data blocks (Arrays)
    Friend Function GatherArrayData(ByVal asName As String) As ImportedDataBlockArray
        ' Uses the same first-match rule, but returns Nothing when nothing is found and does not
        ' report which source held the array.
        For Each loCurrentSource As ImportedDataSource In DataSources
            Dim loBlockArray As ImportedDataBlockArray = loCurrentSource.ArrayBlock(asName)
            If Not loBlockArray Is Nothing Then
                Return loBlockArray
            End If
        Next
        Return Nothing
    End Function


    ' Gathers data from the data blocks (Arrays)
    Friend Function GatherArrayData(ByVal asBlockName As String, ByRef aoSource As ImportedDataSource, ByRef aoBlock As ImportedDataBlockArray) As Boolean
        aoSource = Nothing
        aoBlock = Nothing
        For Each loCurrentSource As ImportedDataSource In DataSources
            aoBlock = loCurrentSource.ArrayBlock(asBlockName)
            If Not aoBlock Is Nothing Then
                aoSource = loCurrentSource
                Exit For
            End If
        Next
        ' Success is judged by the source, because it is assigned only together with a found
        ' block.
        Return Not aoSource Is Nothing
    End Function

    ' Gathers data from the data blocks (Arrays)
    Friend Sub GatherArrayData(ByVal asBlockName As String, ByVal aoSources As List(Of ImportedDataSource), ByVal aoBlocks As List(Of ImportedDataBlockArray))
        ' The caller's lists are cleared and refilled, and the two are filled in step, so
        ' aoSources(i) is always the source of aoBlocks(i).
        aoSources.Clear()
        aoBlocks.Clear()
        For Each loCurrentSource As ImportedDataSource In DataSources
            For Each loCurrentBlock As ImportedDataBlock In loCurrentSource.Blocks
                ' The name must match exactly, ignoring case. Every matching block in every source
                ' is collected, so one source can appear more than once.
                If loCurrentBlock.Info.BlockName.Equals(asBlockName, StringComparison.OrdinalIgnoreCase) Then
                    aoSources.Add(loCurrentSource)
                    aoBlocks.Add(loCurrentBlock)
                End If
            Next
        Next

        ' Check for indexed arrays.
        If aoSources.Count = 0 Then
            ' Example: for "speed" the code looks for blocks whose names begin with "speed#",
            ' takes one per source, and orders them by that source's "index" scalar.
            Const lsToken As String = "#"
            Dim lsName As String = asBlockName & lsToken
            Dim liNameLength As Integer = lsName.Length
            Dim loIndexedBlocks As New SortedDictionary(Of Integer, ImportedDataBlockArray)()
            Dim loSources As New SortedDictionary(Of Integer, ImportedDataSource)()
            For Each loCurrentSource As ImportedDataSource In DataSources
                Dim laoArrays As List(Of ImportedDataBlock) = (From item As ImportedDataBlock In loCurrentSource.Blocks Where item.Info.BlockName.StartsWith(lsName, StringComparison.OrdinalIgnoreCase)).ToList
                Dim laoIndices As List(Of ImportedDataBlock) = (From item As ImportedDataBlock In loCurrentSource.Blocks Where item.Info.BlockName.StartsWith("index", StringComparison.OrdinalIgnoreCase)).ToList
                ' A source counts only when it has exactly one such array and exactly one block
                ' whose name begins with "index". Sources with none or several of either are
                ' skipped silently.
                If laoArrays.Count = 1 AndAlso laoIndices.Count = 1 Then
                    Dim loArray As ImportedDataBlockArray = TryCast(laoArrays.Item(0), ImportedDataBlockArray)
                    Dim loIndex As ImportedDataBlockScalar = TryCast(laoIndices.Item(0), ImportedDataBlockScalar)
                    If Not loArray Is Nothing AndAlso Not loIndex Is Nothing Then
                        ' If two sources share an index byte, the order is ambiguous, so all
                        ' indexed results are dropped and both lists come back empty.
                        If loIndexedBlocks.ContainsKey(loIndex.ValueByte) Then
                            loIndexedBlocks.Clear()
                            loSources.Clear()
                            Exit For
                        Else
                            ' SortedDictionary keeps its keys ascending, so sources with indices
                            ' 2, 0 and 1 come out as 0, 1, 2, and the two AddRange calls stay
                            ' aligned.
                            loIndexedBlocks.Add(loIndex.ValueByte, loArray)
                            loSources.Add(loIndex.ValueByte, loCurrentSource)
                        End If
                    End If
                End If
            Next
            aoSources.AddRange(loSources.Values)
            aoBlocks.AddRange(loIndexedBlocks.Values)
        ElseIf aoSources.Count > 1 Then
            ' Check for array reuse
            Dim loMeasurements As New HashSet(Of String)()
            ' Each matched source adds its "measurement-name" string, and the HashSet drops
            ' duplicates.
            For Each loSource In aoSources
                Dim loBlock = loSource("measurement-name")
                If loBlock IsNot Nothing Then loMeasurements.Add(loBlock.ValueString)
            Next

            ' Example: three matches named A, A and B give 2 names against 3 sources, so all
            ' matches are rejected. A source without a name block also lowers the count and causes
            ' rejection.
            If loMeasurements.Count <> aoSources.Count Then
                ' FAIL: arrays are being reused in 2100 files, which is *illegal*.
                '       Reject all data in this situation.
                aoSources.Clear()
                aoBlocks.Clear()
            End If
        End If
    End Sub

    ' Adds values to the imported data
    Friend Sub AddValues(ByVal aoValues As Dictionary(Of Short, ImportedDataValue))
        ' Every key must already exist in DataBlockArrays, or the lookup throws
        ' KeyNotFoundException. Data types not listed in the Select are skipped without error.
        For Each loEntry As KeyValuePair(Of Short, ImportedDataValue) In aoValues
            Select Case loEntry.Value.DataTypeID
                Case TdsDataTypeID.TdsByte
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesByte, loEntry.Value.ValueByte)
                Case TdsDataTypeID.TdsBoolean
                    ' Booleans are stored through ValueByte in the same byte list as bytes.
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesByte, loEntry.Value.ValueByte)
                Case TdsDataTypeID.TdsDouble
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesDouble, loEntry.Value.ValueDouble)
                Case TdsDataTypeID.TdsInt32
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesInt32, loEntry.Value.ValueInt32)
                Case TdsDataTypeID.TdsInt64
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesInt64, loEntry.Value.ValueInt64)
                Case TdsDataTypeID.TdsSingle
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesSingle, loEntry.Value.ValueSingle)
                Case TdsDataTypeID.TdsTimestamp
                    ' Timestamps are kept as DateTime tick counts in the Int64 list.
                    AddValue(_DataBlockArrays(loEntry.Key).ValuesInt64, loEntry.Value.ValueDateTime.Ticks)
            End Select
        Next
    End Sub
#End Region

#Region " Private Members "
    ' Data sources
    Private _DataSources As Collection(Of ImportedDataSource)
    ''' <summary>
    ''' Keyed by the same Short tag that AddValues receives with each value.
    ''' </summary>
    Private _DataBlockArrays As Dictionary(Of Short, ImportedDataBlockArray)
#End Region

#Region " Private Methods "
    ' Adds one value to the array
    Private Shared Sub AddValue(Of T)(ByVal aoList As FixedList(Of T), ByVal aoValue As T)
        ' Example of why Capacity + 1 is needed: a capacity of 2 gives 2.4, which CInt rounds to
        ' 2, so Capacity + 1 (3) is used instead. A capacity of 0 grows to 1.
        If aoList.Count = aoList.Capacity Then
            ' When full, capacity grows by 20% (at least one), so 100 becomes 120. This way appends
            ' do not resize on every call.
            aoList.Resize(Math.Max(aoList.Capacity + 1, CInt(1.2 * aoList.Capacity)))
        End If
        aoList.Add(aoValue)
    End Sub
#End Region

End Class
