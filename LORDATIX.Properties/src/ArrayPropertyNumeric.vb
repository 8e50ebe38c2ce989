Imports LORDATIX.Units

''' -----------------------------------------------------------------------------
''' <summary>
'''   Base array property for numeric types.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ArrayPropertyNumeric(Of T As {Structure, IComparable})
    Inherits ArrayProperty(Of T)
    Implements INumericProperty

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Set the unit in this property, to another unit if applicable.
    ''' </summary>
    ''' <param name="aiNewUnit">The new unit.</param>
    ''' <param name="abConvert">True to convert the values to the new unit.</param>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Sets the values of the property in the given unit.
    ''' </summary>
    ''' <param name="aoNewValues">The values to set.</param>
    ''' <param name="aiUnit">The unit of the values.</param>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Overloads Sub SetValues(ByVal aoNewValues() As T, ByVal aiUnit As eUnit)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Handles all numeric functionality.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property NumericInfo() As NumericInfo Implements INumericProperty.NumericInfo
        Get
            Return mNumericInfo
        End Get
        Private Set(ByVal value As NumericInfo)
            mNumericInfo = value
        End Set
    End Property
    Private mNumericInfo As NumericInfo

    ''' <summary>
    ''' NumericInfo starts without units, so SetUnitSystem does nothing until InitializeUnits is
    ''' called. An empty folder keeps the array in memory.
    ''' </summary>
    Protected Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType, _
                      ByVal aiElementByteSize As Integer, ByVal asMappedFile As String)
        MyBase.New(aiID, asName, aiDataType, aiElementByteSize, asMappedFile)
        NumericInfo = New NumericInfo
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Performs a binary search for a value in the array. Returns either the exact match
    '''   or the index to insert.
    ''' </summary>
    ''' <param name="aoValue"></param>
    ''' <returns></returns>
    ''' <remarks>
    '''   Supports all numeric types in the system.  Also accepts TimeSpans, and DateTimes. 
    ''' </remarks>
    ''' <exception cref="ArgumentNullException">If the array is empty.</exception>
    ''' -----------------------------------------------------------------------------
    Public Function BinarySearch(ByVal aoValue As T) As Integer

        ' Searches the whole array from index 0.
        Return BinarySearch(aoValue, 0)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Performs a binary search for a value in the array. Returns either the exact match
    '''   or the index to insert.
    ''' </summary>
    ''' <param name="aoValue"></param>
    ''' <param name="aiStartIndex"></param>
    ''' <returns></returns>
    ''' <remarks>
    '''   Supports all numeric types in the system.  Also accepts TimeSpans, and DateTimes. 
    ''' </remarks>
    ''' <exception cref="ArgumentNullException">If the array is empty.</exception>
    ''' -----------------------------------------------------------------------------
    Public Function BinarySearch(ByVal aoValue As T, ByVal aiStartIndex As Integer) As Integer

        ' Process the array item.
        Dim liLowerIndex As Integer = aiStartIndex
        ' Values from aiStartIndex to UpperBound must be sorted ascending, or the result has
        ' no meaning. An empty property throws ArgumentNullException.
        Dim liUpperIndex As Integer = Me.UpperBound
        Dim liMiddleIndex As Integer
        Dim liComparison As Integer

        ' Ensure the array contains values.
        If Me.Length = 0 Then Throw New ArgumentNullException("aoValue")

        ' Search for a loop condition and check as well.
        Do While liLowerIndex <= liUpperIndex

            ' Determine the middle index between the high and low boundaries.
            ' The mid point check here and divide by two is to reduce loss of 
            ' precision during integer division.  Ensures a proper index is
            ' reached if the search boundaries are even or odd in differen situations.
            liMiddleIndex = Convert.ToInt32(liLowerIndex + ((liUpperIndex - liLowerIndex) / 2))

            ' Compare the value based on the data type.
            liComparison = aoValue.CompareTo(GetValue(liMiddleIndex))

            ' Determine if value is equal.
            If liComparison = 0 Then

                ' Return this index.
                Return liMiddleIndex

            ElseIf liComparison < 0 Then

                ' The desired value is smaller than the middle index value.
                ' The value is in the lower 50%.
                liUpperIndex = liMiddleIndex - 1

            Else

                ' The desired value is greater than the middle index value.
                ' The value is either where the middle is now, or in the upper 50%.
                liLowerIndex = liMiddleIndex + 1

            End If

        Loop

        ' When the value is not found, this is the insertion index: the first position whose
        ' value is greater. For example, searching {10, 20, 30} for 25 returns 2, and for 40
        ' returns 3 (equal to Length). With duplicates, any matching index may be returned.
        Return liLowerIndex


    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set the unit system to metric or US Customary.
    ''' </summary>
    ''' <param name="abMetric">Set to metric, otherwise US customary.</param>
    ''' <remarks></remarks>
    Public Sub SetUnitSystem(ByVal abMetric As Boolean) Implements INumericProperty.SetUnitSystem
        ' Nothing happens without a unit or without both defaults. Conversion runs only when
        ' the current unit differs, so repeated calls do not convert twice.
        If NumericInfo.HasUnits Then
            If NumericInfo.DefaultMetricUnit IsNot Nothing AndAlso NumericInfo.DefaultUSCSUnit IsNot Nothing Then
                If abMetric Then
                    'it is a metric value so now check to see if
                    'the current units are metric also
                    If NumericInfo.Unit.ID <> NumericInfo.DefaultMetricUnit.ID Then
                        'if we are not already metric, then convert it
                        SetUnit(NumericInfo.DefaultMetricUnit.ID, True)
                    End If
                Else
                    'it is a USCS value so now check to see if
                    'the current units are USCS also
                    If NumericInfo.Unit.ID <> NumericInfo.DefaultUSCSUnit.ID Then
                        'if we are not already USCS, then convert it to USCS
                        SetUnit(NumericInfo.DefaultUSCSUnit.ID, True)
                    End If
                End If
            End If
        End If
    End Sub

End Class
