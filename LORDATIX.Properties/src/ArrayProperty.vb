Imports System.Collections.ObjectModel
Imports System.IO
Imports LORDATIX.Common
Imports LORDATIX.Common.Utility
Imports LORDATIX.Properties.Common

''' -----------------------------------------------------------------------------
''' <summary>
'''   Base array property.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ArrayProperty(Of T)
    Inherits ArrayPropertyBase
    Implements IEnumerable(Of T)

#Region "Constants"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Defines the maximum size of a buffer when copying streams.
    ''' </summary>
    ''' <remarks>The number is 32x1024, or 32KB.</remarks>
    ''' -----------------------------------------------------------------------------
    Private Const ciBufferSize As Integer = 32 * 1024
#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   The the values of the array property.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected mValues() As T

#Region "Abstract Routines"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the value of the property at the specified index.
    ''' </summary>
    ''' <param name="aiIndex">Index of the value.</param>
    ''' <returns>The value.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Function GetValue(ByVal aiIndex As Integer) As T

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Sets the value a the specified index.
    ''' </summary>
    ''' <param name="Value">The value to set.</param>
    ''' <param name="Index">The index to set the value for.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Sub SetValue(ByVal Value As T, ByVal Index As Integer)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Sets a segment of values at a target position.
    ''' </summary>
    ''' <param name="aoNewValues">The new values to set.</param>
    ''' <param name="aiTargetIndex">The target position in the property for the new values to start.</param>
    ''' <remarks>Does not verify the property has sapce to receive the values.</remarks>
    ''' -----------------------------------------------------------------------------
    Protected MustOverride Overloads Sub SetValues(ByVal aoNewValues As ArraySegment(Of T), ByVal aiTargetIndex As Integer)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines if any of the values in the current array property match the values in the array property
    ''' passed as an argument.
    ''' </summary>
    ''' <param name="aoComparison">The array property to compare to.</param>
    ''' <returns>Returns true if all the values in the current array are found to match the other array.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of T)) As Boolean

#End Region

    ''' <summary>
    ''' In-memory constructor. Storage starts as an empty array rather than Nothing, so Length 0
    ''' and mValues agree, and CopyTo and IndexOf work before the first Resize.
    ''' </summary>
    Protected Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType,
                      ByVal aiElementByteSize As Integer)

        MyBase.New(aiID, asName, aiDataType, aiElementByteSize)
        mValues = Array.Empty(Of T)()

    End Sub

    ''' <summary>
    ''' Mapping constructor. The base opens a file when the folder is non-empty. mValues is
    ''' still set to an empty array, so it is never Nothing while the property is alive.
    ''' </summary>
    Protected Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType,
                      ByVal aiElementByteSize As Integer, ByVal asMappingFolder As String)

        MyBase.New(aiID, asName, aiDataType, aiElementByteSize, asMappingFolder)
        mValues = Array.Empty(Of T)()

    End Sub


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Dispose the array property.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Cleanup runs only on an explicit Dispose. RemoveMapping resets Length to 0 and
        ' clears IsMapped, so the base Dispose that runs next does not remove the mapping a
        ' second time.
        If disposing Then

            ' Ensure the file is removed.
            If IsMapped Then

                RemoveMapping()

            Else

                ' Release references.
                mValues = Nothing

            End If

        End If

        ' Must stay last, after the file or array has been released.
        MyBase.Dispose(disposing)

    End Sub


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets all the values of the array property.
    ''' </summary>
    ''' <returns>The values of the array.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <exception cref="OutOfMemoryException">
    ''' If the property is mapped and the array exceeds the 32 bit address range.
    ''' </exception>
    ''' -----------------------------------------------------------------------------
    Public Overridable Overloads Function GetValues() As T()

        ' An empty property returns a shared empty array, never Nothing.
        If Me.Length = 0 Then

            Return Array.Empty(Of T)()

        Else

            ' UpperBound is Length - 1, so this holds Length elements; for example, Length 5
            ' gives indexes 0 to 4.
            Dim moArray(0 To UpperBound) As T
            Dim liIndexStart As Integer

            ' Get the values.
            If Me.IsMapped Then

                ' Read the whole file into memory.
                Dim liBytesRead As Integer
                ' Buffer.BlockCopy works in bytes and accepts only arrays of primitive element
                ' types. liIndexStart is therefore a byte offset into moArray. For example, a
                ' 100,000 byte file is read as 32768, 32768, 32768 and 1696 bytes, then a read
                ' of 0 ends the loop.
                Dim laBuffer(0 To ciBufferSize - 1) As Byte

                ' Reading always starts at byte 0 because the file position is shared with
                ' every other read and write on MappedFile.
                MappedFile.Seek(0, SeekOrigin.Begin)
                Do

                    ' Read from the file.
                    liBytesRead = MappedFile.Read(laBuffer, 0, ciBufferSize)

                    ' Copy to the array.
                    Buffer.BlockCopy(laBuffer, 0, moArray, liIndexStart, liBytesRead)

                    ' Increment the next target index.
                    liIndexStart += liBytesRead

                Loop While liBytesRead <> 0

            Else

                ' Copy the array.
                mValues.CopyTo(moArray, 0)

            End If

            ' Return the array.
            Return moArray

        End If

    End Function

    ''' <summary>
    ''' Copy the values of the property into the given array.
    ''' </summary>
    ''' <param name="aValues">The array to receive the values.</param>
    ''' <exception cref="ArgumentException">If <paramref name="aValues"/> is not the correct length.</exception>
    ''' <remarks>Ensures the number of values in <paramref name="aValues"/> is equal to the number of values in the property.</remarks>
    Public Overloads Sub GetValues(ByVal aValues() As T)

        ' Ensure the array is the correct size.
        If aValues.Length <> Length Then Throw New ArgumentException("Array length mismatch.", "aValues")

        ' Get the values.
        Dim liIndexStart As Integer
        ' The file is copied byte for byte from offset 0, which is why aValues must be exactly
        ' Length long (checked above).
        If Me.IsMapped Then

            ' Read the whole file into memory.
            Dim liBytesRead As Integer
            Dim laBuffer(0 To ciBufferSize - 1) As Byte

            MappedFile.Seek(0, SeekOrigin.Begin)
            Do

                ' Read from the file.
                liBytesRead = MappedFile.Read(laBuffer, 0, ciBufferSize)

                ' Copy to the array.
                Buffer.BlockCopy(laBuffer, 0, aValues, liIndexStart, liBytesRead)

                ' Increment the next target index.
                liIndexStart += liBytesRead

            Loop While liBytesRead <> 0

        Else

            ' Copy the array.
            mValues.CopyTo(aValues, 0)

        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the values of the given array in the order of the index.
    ''' </summary>
    ''' <param name="aiIndexes">The list of indexes to extract the values for.</param>
    ''' <returns>An array of values in the order of the indexes.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetValues(ByVal aiIndexes() As Integer) As T()
        ' Wraps the whole index array. A null array throws ArgumentNullException from the
        ' ArraySegment constructor.
        Return GetValues(New ArraySegment(Of Integer)(aiIndexes))
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the values of the given array in the order of the index.
    ''' </summary>
    ''' <param name="aIndexes">The list of indexes to extract the values for.</param>
    ''' <returns>An array of values in the order of the indexes.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overridable Overloads Function GetValues(ByVal aIndexes As ArraySegment(Of Integer)) As T()

        ' An empty property or an empty index list returns an empty array, and the indexes are
        ' not examined.
        If Length = 0 OrElse aIndexes.Count = 0 Then

            Return Array.Empty(Of T)()

        Else

            ' This is the segment's underlying array, so the loop below walks positions Offset
            ' to Offset + Count - 1 of it, not from 0.
            Dim aiOrderedIndexes() As Integer = aIndexes.Array
            ' The result has one slot per index, in index order. Duplicate indexes repeat a
            ' value, and any index outside 0 to UpperBound throws IndexOutOfRangeException in
            ' the lookup below.
            Dim aoValues(0 To aIndexes.Count - 1) As T
            Dim liValueIndex As Integer
            Dim aoCurrentValues() As T

            ' Need the whole array the first time to get the values from because the
            ' indexes can be in any random order.  It is possible that the values could
            ' be obtained using an array index, that assumed order, but unnecessary for now.
            If IsMapped Then

                ' A mapped property reads its whole file once, so random indexes cost a single
                ' pass over the file.
                aoCurrentValues = GetValues()

            Else

                ' In memory the lookup reads mValues directly; no copy is made.
                aoCurrentValues = mValues

            End If

            ' Iterate over the indexes.
            For liArrayIndex As Integer = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1

                ' Copy the value.
                aoValues(liValueIndex) = aoCurrentValues(aiOrderedIndexes(liArrayIndex))

                ' Increment to the next value position.
                liValueIndex += 1

            Next

            ' Return the values.
            Return aoValues

        End If

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Gets a range of indexes from the array.
    ''' </summary>
    ''' <param name="aiStartIndex">Index of the start.</param>
    ''' <param name="aiStopIndex">Index of the stop.</param>
    ''' <returns>An array of values from the property.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overridable Overloads Function GetValues(ByVal aiStartIndex As Integer, ByVal aiStopIndex As Integer) As T()

        ' The range is inclusive at both ends; for example, start 3 and stop 7 give 5 values.
        ' An empty property returns an empty array whatever the bounds are.
        If Me.Length = 0 Then

            Return Array.Empty(Of T)()

        Else

            ' Inclusive bounds give stop - start + 1 elements.
            Dim moReturnValues(0 To aiStopIndex - aiStartIndex) As T
            Dim liIndexStart As Integer

            ' Get the values.
            If Me.IsMapped Then

                ' Example: indexes 3 to 7 with 8 byte elements give lByteLength 40, and the
                ' seek goes to byte 24.
                Dim liBytesRead As Integer
                Dim lByteLength As Integer
                Dim laBuffer(0 To ciBufferSize - 1) As Byte

                ' Cheat on the bytelength for now.
                lByteLength = ((aiStopIndex + 1) - aiStartIndex) * ElementByteSize

                ' Read the whole file into memory.
                MappedFile.Seek(aiStartIndex * ElementByteSize, SeekOrigin.Begin)
                ' Reads at most lByteLength bytes, in chunks of up to 32KB. Once lByteLength
                ' reaches 0, a zero-length read returns 0 and ends the loop. End of file also
                ' ends it.
                Do

                    Dim liBytesToRead As Integer

                    ' Ensure the size of the Buffer is optimized.
                    If lByteLength > ciBufferSize Then
                        liBytesToRead = ciBufferSize
                    Else
                        liBytesToRead = lByteLength
                    End If

                    ' Read from the file.
                    liBytesRead = MappedFile.Read(laBuffer, 0, liBytesToRead)

                    ' Decrement the amount to be read.
                    lByteLength -= liBytesRead

                    ' Copy to the array.
                    Buffer.BlockCopy(laBuffer, 0, moReturnValues, liIndexStart, liBytesRead)

                    ' Increment the next target index.
                    liIndexStart += liBytesRead

                Loop While liBytesRead <> 0

            Else

                ' Copy the array.
                Array.Copy(mValues, aiStartIndex, moReturnValues, 0, moReturnValues.Length)

            End If

            ' Return the array.
            Return moReturnValues

        End If

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Converts the values of the array into a collection.
    ''' </summary>
    ''' <returns>Returns a collection.</returns>
    ''' <exception cref="OutOfMemoryException">
    ''' If the property is mapped and the array exceeds the 32 bit address range.
    ''' </exception>
    ''' <remarks>The collection is read-only.</remarks>
    Public Function GetValuesAsCollection() As ReadOnlyCollection(Of T)

        ' Only the mapped case builds a new array. The empty case uses a shared empty array,
        ' and the in-memory case uses mValues itself.
        Dim moArray() As T
        Dim liIndexStart As Integer

        If Length = 0 Then

            moArray = Array.Empty(Of T)()

        ElseIf IsMapped Then

            Dim liBytesRead As Integer
            Dim laBuffer(0 To ciBufferSize - 1) As Byte

            ' Set the size of the array.
            ReDim moArray(0 To Length - 1)

            ' Read the whole file into memory.
            MappedFile.Seek(0, SeekOrigin.Begin)
            Do

                ' Read from the file.
                liBytesRead = MappedFile.Read(laBuffer, 0, ciBufferSize)

                ' Copy to the array.
                Buffer.BlockCopy(laBuffer, 0, moArray, liIndexStart, liBytesRead)

                ' Increment the next target index.
                liIndexStart += liBytesRead

            Loop While liBytesRead <> 0

        Else

            ' Not a copy. ReadOnlyCollection wraps mValues, so changes written into mValues
            ' show through the collection until a Resize replaces the array.
            moArray = mValues

        End If

        ' Return a collection.
        Return New ReadOnlyCollection(Of T)(moArray)

    End Function

#Region "Properties & Methods"
    ''' <summary>
    ''' Gets or sets the last value in the <see cref="mValues">mValues</see>
    ''' property.
    ''' </summary>
    ''' <value>
    ''' The type is defined with the specific implementation
    ''' of the <see cref="ArrayProperty(Of T)">ArrayProperty(Of T)</see>
    ''' class.
    ''' </value>
    ''' <returns>
    ''' <para>Returns the available type.</para>
    ''' <para>-or-</para>
    ''' <para>Returns the default value for
    ''' the type if the <see cref="mValues">mValues</see>
    ''' array is empty.</para>
    ''' </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastValue() As T
        Get
            ' An empty property returns the default of T, for example 0 for numeric types.
            If Me.Length = 0 Then
                Return Nothing
            Else
                Return GetValue(UpperBound)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Searches for the first instance of the specified value within
    ''' the <see cref="mValues">mValues</see> array.
    ''' </summary>
    ''' <param name="Value">The value to search for.</param>
    ''' <returns>
    ''' <para>Returns the zero-based index of the first occurence
    ''' of the value within the <see cref="mValues">mValues</see>
    ''' array.</para>
    ''' <para>-or-</para>
    ''' <para>Returns -1 if the value is not found within the
    ''' <see cref="mValues">mValues</see> array.</para>
    ''' </returns>
    ''' <remarks></remarks>
    Public Function IndexOf(ByVal Value As T) As Integer
        ' Searches mValues only; the file of a mapped property is not read here. After an
        ' in-memory Dispose, mValues is Nothing and the result is -1.
        If mValues Is Nothing Then
            Return -1
        Else
            Return Array.IndexOf(mValues, Value)
        End If
    End Function

    ''' <summary>
    ''' Resizes the <see cref="mValues">mValues</see> array to 1 value
    ''' greater than it's current length.
    ''' </summary>
    ''' <param name="aNewValue"></param>
    ''' <remarks></remarks>
    Public Sub Append(ByVal aNewValue As T)

        ' Suppress events.
        Ready = False

        ' Increase the size of the property.
        Resize(Length + 1, True)

        ' Allow events again.
        Ready = True

        ' Set the value of the new index.
        Me.SetValue(aNewValue, Me.UpperBound)

    End Sub

#Region "SetValues"
    ''' <summary>
    ''' Appends new values to the array property.
    ''' </summary>
    ''' <param name="aoNewValues">An array of new values to append.</param>
    ''' <remarks>This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see> event on the parent <see cref="PropertyBase"/>object.</remarks>
    Public Sub Append(ByVal aoNewValues() As T)

        ' An empty input does nothing and raises no event. Resize runs with events suppressed,
        ' so at most one change is reported for the whole append.
        If aoNewValues.Length > 0 Then

            ' Save the current length.
            Dim liAppendIndex As Integer = Me.Length

            ' Suppress the events.
            Ready = False

            ' Increase the size of the property.
            Me.Resize(Me.Length + aoNewValues.Length, True)

            ' Allow events again.
            Ready = True

            ' Resize preserved the old values, and the new ones start at the old length.
            ' Mapped storage goes through the overridable segment write; in-memory storage
            ' uses a direct Array.Copy.
            If IsMapped Then

                ' Place at the last value.
                SetValues(aoNewValues, liAppendIndex)

            Else

                ' Place at the last value.
                Array.Copy(aoNewValues, 0, mValues, liAppendIndex, aoNewValues.Length)
                ' The in-memory path raises its single change event here, after the copy.
                OnPropertyChanged()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Appends new values to the array property.
    ''' </summary>
    ''' <param name="aProperty">An array property of the same type.</param>
    ''' <remarks>This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see> event on the parent <see cref="PropertyBase"/>object.</remarks>
    Public Sub Append(ByVal aProperty As ArrayProperty(Of T))

        ' An empty source does nothing. Otherwise the target grows first, then SetValues
        ' writes the source at the old length and raises the event.
        If aProperty.Length > 0 Then

            ' Save the current length.
            Dim liAppendIndex As Integer = Me.Length

            ' Suppress the events.
            Ready = False

            ' Increase the size of the property.
            Me.Resize(Me.Length + aProperty.Length, True)

            ' Allow events again.
            Ready = True

            ' Place at the last value.
            SetValues(aProperty, liAppendIndex)

        End If

    End Sub

    ''' <summary>
    ''' Sets the values in the array property.
    ''' </summary>
    ''' <param name="Values">The values to set.</param>
    ''' <remarks>
    ''' The method automatically resizes the array prior to setting the new values.
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overloads Sub SetValues(ByVal Values() As T)

        ' Handle the two cases of setting values to null and an empty array.
        ' These are essentially the same case, and Resize(0) will handle
        ' casting of null to T().
        If (Values Is Nothing) OrElse Values.Length = 0 Then

            ' Resize the mapped file.
            Resize(0, False)

        Else

            ' Suppress events.
            Ready = False

            ' Resize the array.
            Resize(Values.Length, False)

            ' Allow events again.
            Ready = True

            ' Set the values.
            SetValues(Values, 0)

        End If

    End Sub

    ''' <summary>
    ''' Sets a segment of values within the existing property starting at a specific index.
    ''' </summary>
    ''' <param name="aoNewValues">The values to set into the array.</param>
    ''' <param name="aiTargetIndex">The index at which the new values should be placed in the array.</param>
    ''' <remarks>
    ''' The method checks to ensure the array contains enough space to store the new values starting at
    ''' <paramref name="aiTargetIndex"/>.
    ''' <para></para>
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overloads Sub SetValues(ByVal aoNewValues() As T, ByVal aiTargetIndex As Integer)
        SetValues(New ArraySegment(Of T)(aoNewValues), aiTargetIndex)
    End Sub

    ''' <summary>
    ''' Sets the values into the existing array from a source array.
    ''' </summary>
    ''' <param name="aoNewValues">An array segment containing the values to set into the array.</param>
    ''' <remarks>
    ''' The method resizes the array based on the <paramref name="aoNewValues"/> parameter.
    ''' <para></para>
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overloads Sub SetValues(ByVal aoNewValues As ArraySegment(Of T))

        ' An empty segment resizes to 0 with events enabled, so Resize reports the change
        ' itself. If the length is already 0, Resize returns early and no event is raised.
        If aoNewValues.Count = 0 Then

            ' Resize the mapped file.
            Resize(0, False)

        Else

            ' Suppress events.
            Ready = False

            ' Resize the array.
            Resize(aoNewValues.Count, False)

            ' Allow events again.
            Ready = True

            ' Set the values.
            SetValues(aoNewValues, 0)

        End If

    End Sub

    ''' <summary>
    ''' Sets the values in the array property.
    ''' </summary>
    ''' <param name="aProperty">The values to set.</param>
    ''' <remarks>
    ''' The method automatically resizes the array prior to setting the new values.
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overloads Sub SetValues(ByVal aProperty As ArrayProperty(Of T))

        ' Three copy paths. If this property is mapped, the source writes itself into this
        ' file. If only the source is mapped, its file is read as bytes. If both are in
        ' memory, Array.Copy is used.
        If aProperty.Length = 0 Then

            ' Resize the mapped file.
            Resize(0, False)

        Else

            ' Suppress events.
            Ready = False

            ' Resize the array.
            Resize(aProperty.Length, False)

            ' Allow events again.
            Ready = True

            ' Set the values.
            If IsMapped Then

                ' Seek to the beginning of me.
                MappedFile.Seek(0, SeekOrigin.Begin)

                ' Copy the array.
                aProperty.CopyTo(MappedFile)

            ElseIf aProperty.IsMapped Then

                ' Seek to the beginning.
                aProperty.MappedFile.Seek(0, SeekOrigin.Begin)

                ' Copy the array.
                CopyFrom(aProperty.MappedFile, aProperty.ElementByteSize * aProperty.Length)

            Else

                ' Copy the array.
                Array.Copy(aProperty.mValues, 0, mValues, 0, aProperty.Length)

            End If

            ' Exactly one event after all copying, because the Resize above ran while events
            ' were suppressed.
            OnPropertyChanged()

        End If

    End Sub

    ''' <summary>
    ''' Sets an array property into another array property.
    ''' </summary>
    ''' <param name="aProperty"></param>
    ''' <param name="aiTargetIndex"></param>
    ''' <remarks>
    ''' The method checks to ensure the array contains enough space to store the new values starting at
    ''' <paramref name="aiTargetIndex"/>.
    ''' <para></para>
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overloads Sub SetValues(ByVal aProperty As ArrayProperty(Of T), ByVal aiTargetIndex As Integer)

        ' Set the values only when the source property has values.
        If aProperty.Length > 0 Then

            ' Set the values.
            If IsMapped Then

                ' Seek to the beginning of me.
                MappedFile.Position = aiTargetIndex * ElementByteSize

                ' Copy the array.
                ' Stream.CopyTo copies from the source start to its end. The target is written
                ' from aiTargetIndex * ElementByteSize; for example, index 10 with 4 byte
                ' elements starts at byte 40. No resize is done here, so callers size the
                ' target first, as Append does.
                aProperty.CopyTo(MappedFile)

            ElseIf aProperty.IsMapped Then

                ' Copy the array.
                aProperty.CopyTo(mValues, aiTargetIndex)

            Else

                ' Copy the array.
                Array.Copy(aProperty.mValues, 0, mValues, aiTargetIndex, aProperty.Length)

            End If

            ' One event per call, whichever storage path was taken.
            OnPropertyChanged()

        End If

    End Sub
#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Resizes an array.
    ''' </summary>
    ''' <param name="aiLength">The new length of the array.</param>
    ''' <param name="abPreserve">
    ''' True to preserve data.
    ''' False to lose data.
    ''' </param>
    ''' <remarks>
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    Public Overrides Function Resize(ByVal aiLength As Integer, ByVal abPreserve As Boolean) As Boolean

        ' If the length of the array is already a match, then nothing is required.
        If Length = aiLength Then Return True

        ' Resize underlying storage.
        If IsMapped Then

            ' If discarding current values, then remove all content.
            If abPreserve = False Then MappedFile.SetLength(0)

            ' Set the length of the file.
            MappedFile.SetLength(aiLength * ElementByteSize)

        Else

            ' ReDim Preserve keeps the first min(old, new) values. For example, shrinking 5 to
            ' 3 keeps indexes 0 to 2, and growing 3 to 5 pads with the default of T.
            If abPreserve Then
                ' Resize the array.
                ReDim Preserve mValues(0 To aiLength - 1)
            Else
                ' For length 0 this gives an empty array (0 To -1), not Nothing.
                mValues = New T(0 To aiLength - 1) {}
            End If

        End If

        ' Set the length of the array.
        Length = aiLength

        ' Notify the observers that the array was resized.
        OnPropertyChanged()

        ' Always True. When the length already matches, the method returns before this point
        ' with no storage change and no event. A mapped file is truncated to 0 first when
        ' values are not preserved.
        Return True

    End Function

    ''' <summary>
    ''' Enumeration is only available in memory; a mapped property throws
    ''' NotImplementedException. For Each over a mapped property therefore fails, so use
    ''' GetValues first.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        If Me.IsMapped Then
            ' Computationally non-trivial implementation
            ' needing memory buffer copies.
            Throw New NotImplementedException()
        Else
            Return CType(mValues, IEnumerable(Of T)).GetEnumerator()
        End If
    End Function

    ''' <summary>
    ''' The non-generic enumerator follows the same rule as the generic one.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If Me.IsMapped Then
            ' Computationally non-trivial implementation
            ' needing memory buffer copies.
            Throw New NotImplementedException()
        Else
            Return mValues.GetEnumerator()
        End If
    End Function

#End Region

#Region "Copy/Paste Operations"

    ''' <summary>
    ''' Sort the values of the array.
    ''' </summary>
    ''' <param name="aiSortedIndexes"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Sub Sort(ByVal aiSortedIndexes() As Integer)

        ' Ensure the array is not empty.
        If Length <= 0 Then Return

        ' Each entry of aiSortedIndexes is the old index to place at that new position. For
        ' example, values {30, 10, 20} with indexes {1, 2, 0} become {10, 20, 30}. The new
        ' length equals the number of entries.
        Dim aoValues() As T

        ' Get the values from the array, using the sorted indexes.
        aoValues = Me.GetValues(aiSortedIndexes)

        ' Reset the array with the sorted values
        Me.SetValues(aoValues)


    End Sub


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Copies a stream into the array.
    ''' </summary>
    ''' <param name="aoStream">The stream to copy.</param>
    ''' <param name="aiByteLength">The length, in bytes, of data in the stream.</param>
    ''' <remarks>
    ''' The method supports strings.
    ''' <para></para>
    ''' This function performs one <see cref="ArrayProperty(Of T).OnPropertyChanged">OnPropertyChanged</see>
    ''' event on the parent <see cref="PropertyBase"/> object.
    ''' </remarks>
    ''' <exception cref="NotSupportedException">
    ''' If the element of this array is variable length.
    ''' </exception>
    Public Overridable Sub CopyFrom(ByVal aoStream As Stream, ByVal aiByteLength As Integer)

        ' Events stay suppressed for the whole copy, and one event is raised at the end.
        Dim liElementCount As Integer

        ' Suppress events.
        Ready = False

        ' A byte length of 0 empties the property.
        If aiByteLength = 0 Then

            Resize(0, False)

        ElseIf ElementByteSize <= 0 Then

            ' The size of the elements in the array must be fixed.
            Ready = True
            Throw New NotSupportedException()

        Else

            ' Resize the mapped file.
            liElementCount = aiByteLength \ ElementByteSize
            ' Integer division drops any trailing partial element; for example, 100 bytes of 8
            ' byte elements gives 12 elements. Resizing without preserve discards the old
            ' values.
            Resize(liElementCount, False)

            ' The mapped copy writes from byte 0 and flushes so the data reaches the file
            ' before the event.
            If IsMapped Then

                ' Seek to the beginning of me.
                MappedFile.Seek(0, SeekOrigin.Begin)

                ' Copy the stream.
                Utility.StreamCopy(aoStream, Me.MappedFile, aiByteLength)

                ' Ensure everything is written to disk.
                MappedFile.Flush()

            Else

                Arrays.CopyFrom(aoStream, aiByteLength, mValues, 0)

            End If

        End If

        ' Allow events again.
        Ready = True

        ' A single event, raised after Ready is restored. It is raised even when the property
        ' was only emptied.
        OnPropertyChanged()

    End Sub

    ''' <summary>
    ''' Copies the array to a given stream.
    ''' </summary>
    ''' <param name="aoTarget">The stream that receives the bytes.</param>
    ''' <exception cref="NotSupportedException">
    ''' If the array contains records of variable length.
    ''' </exception>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Overloads Sub CopyTo(ByVal aoTarget As Stream)

        ' An empty property writes nothing to the target.
        If Length = 0 Then Return

        ' Mapped storage copies the whole file from byte 0 to the target's current position.
        If IsMapped Then

            ' Seek to the beginning.
            MappedFile.Seek(0, SeekOrigin.Begin)

            ' Copy the file stream.
            MappedFile.CopyTo(aoTarget)

        ElseIf ElementByteSize > 0 Then

            ' The values are in memory.
            Dim laBuffer(0 To ciBufferSize - 1) As Byte
            ' liBytesToCopy counts elements and liByteCount counts bytes. For example, 8 byte
            ' elements give 4096 elements per 32KB chunk, so 10,000 elements are written as
            ' 4096, 4096 and 1808.
            Dim liElementCount As Integer
            Dim liBytesToCopy As Integer
            Dim liByteCount As Integer
            Dim liRemainingElements As Integer = Length
            Dim liElementIndex As Integer

            liElementCount = ciBufferSize \ ElementByteSize
            Do

                ' Determine the number of values to copy at once.
                If liRemainingElements > liElementCount Then
                    liBytesToCopy = liElementCount
                Else
                    liBytesToCopy = liRemainingElements
                End If

                ' Translate to number of bytes.
                liByteCount = liBytesToCopy * ElementByteSize

                ' Get the values into the buffer.
                Buffer.BlockCopy(mValues, liElementIndex * ElementByteSize, laBuffer, 0, liByteCount)

                ' Write the bytes to the stream.
                aoTarget.Write(laBuffer, 0, liByteCount)

                ' Increment the element pointer.
                liElementIndex += liBytesToCopy

                ' Decrement the amount remaining to copy.
                liRemainingElements -= liBytesToCopy

            Loop While liRemainingElements <> 0

        Else

            ' Cannot copy from an array of variable elements.
            Throw New NotSupportedException()

        End If

    End Sub

    ''' <summary>
    ''' Deposits the values held in the array property to the target
    ''' array's element at the target index.
    ''' </summary>
    ''' <param name="target">The target array to deposit the values.</param>
    ''' <param name="index">The target index of the destination element.</param>
    ''' <remarks></remarks>
    ''' <exception cref="NotSupportedException">
    ''' Thrown if the size of the elements are variable (dynamic).
    ''' </exception>
    Public Overridable Overloads Sub CopyTo(ByVal target() As T, ByVal index As Integer)

        ' Nothing is copied when the property is empty.
        If Length <= 0 Then Return

        ' The mapped path uses Buffer.BlockCopy, whose offsets are in bytes. The target
        ' position is index * ElementByteSize; for example, index 3 with 4 byte elements
        ' starts at byte 12.
        If IsMapped Then

            Dim liCount As Integer
            Dim liIndex As Integer
            Dim laBuffer(0 To ciBufferSize - 1) As Byte

            ' Get the target index.
            liIndex = ElementByteSize * index

            ' Seek to the beginning.
            MappedFile.Seek(0, SeekOrigin.Begin)

            ' Copy the file stream.
            Do

                ' Read the next buffer.
                liCount = MappedFile.Read(laBuffer, 0, ciBufferSize)

                ' Copy the buffer into the target.
                Buffer.BlockCopy(laBuffer, 0, target, liIndex, liCount)

                ' Increment the index.
                liIndex += liCount

            Loop While liCount <> 0

        ElseIf ElementByteSize > 0 Then

            ' The target must have room for Length values from index onward, otherwise
            ' Array.Copy throws ArgumentException.
            Array.Copy(mValues, 0, target, index, Length)

        Else

            ' Cannot copy from an array of variable elements.
            Throw New NotSupportedException()

        End If

    End Sub

#End Region

End Class
