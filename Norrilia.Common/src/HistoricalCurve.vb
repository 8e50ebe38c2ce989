' Holds a per-pass history of a measured value as parallel arrays in one property collection:
' timestamp, elapsed minutes, pass count, mean value, change, percent change, fitted pass counts
' and fitted values. The constructor registers every array under its private id and fixes the data
' source. Initialize then sizes the six per-pass arrays and sets NumPasses, and PrependPass grows
' those six by one slot at the front. All typed getters read from the same collection, so they
' share its state and its unit system.
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

Public NotInheritable Class HistoricalCurve

#Region "Private Data Members"
  ''' <summary>
  ''' Backing store for every array property; each getter fetches its entry by eProperty id, so an
  ''' id has to be registered in the constructor before its getter is read.
  ''' </summary>
  Private ReadOnly Property Properties As New PropertyCollection
  Private mNumPasses As Integer
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' Count of passes the per-pass arrays are sized for; only Initialize and PrependPass change it,
  ''' and PrependPass uses it as the current array length.
  ''' </summary>
  Public Property NumPasses As Integer
    Get
      Return mNumPasses
    End Get
    Private Set(value As Integer)
      mNumPasses = value
    End Set
  End Property

  Public ReadOnly Property PassCount As TGInt32Array
    Get
      Return Properties.ItemAsInt32Array(eProperty.PassCount)
    End Get
  End Property

  Public ReadOnly Property ElapsedMinutes As TGInt32Array
    Get
      Return Properties.ItemAsInt32Array(eProperty.ElapsedMinutes)
    End Get
  End Property

  Public ReadOnly Property MeanValue As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.MeanValues)
    End Get
  End Property

  Public ReadOnly Property FittedPassCount As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.FittedPassCounts)
    End Get
  End Property

  Public ReadOnly Property FittedValue As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.FittedValues)
    End Get
  End Property

  Public ReadOnly Property Timestamp As TGDateTimeArray
    Get
      Return Properties.ItemAsDateTimeArray(eProperty.Timestamp)
    End Get
  End Property

  Public ReadOnly Property ValueChange As TGSingleArray
    Get
      Return Properties.ItemAsSingleArray(eProperty.ValueChange)
    End Get
  End Property

  Public ReadOnly Property ValuePercentChange As TGSingleArray
    Get
      Return Properties.ItemAsSingleArray(eProperty.ValuePercentChange)
    End Get
  End Property

  Public ReadOnly Property DataSource As New ReadOnlyValueProperty(Of eDataSource)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Registers all eight arrays with their data types, records the data source once, and gives the
  ''' percent-change array percent units.
  ''' </summary>
  Friend Sub New(aiData As eDataSource)
    Properties.Add(eProperty.Timestamp, eDataType.tdgDateTimeArray)
    Properties.Add(eProperty.ElapsedMinutes, eDataType.tdgInt32Array)
    Properties.Add(eProperty.PassCount, eDataType.tdgInt32Array)
    Properties.Add(eProperty.MeanValues, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.FittedPassCounts, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.FittedValues, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.ValueChange, eDataType.tdgSingleArray)
    Properties.Add(eProperty.ValuePercentChange, eDataType.tdgSingleArray)

    DataSource.SetValue(aiData)
    ValuePercentChange.NumericInfo.InitializeUnits(eUnit.PERCE)
  End Sub
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' Call before PrependPass, which assumes each per-pass array holds NumPasses elements. Sizes the
  ''' six per-pass arrays to aiNumPasses, copies units from aoNumericInfo onto MeanValue and
  ''' FittedValue, and stores the count; FittedValue and FittedPassCount are not resized here.
  ''' </summary>
  Friend Sub Initialize(aiNumPasses As Integer, aoNumericInfo As NumericInfo)
    'Don't change increase the capacity of these array properties. It radically adds
    'to the amount of memory the thermal data structure uses.
    ElapsedMinutes.Resize(aiNumPasses, False)
    Timestamp.Resize(aiNumPasses, False)
    PassCount.Resize(aiNumPasses, False)
    MeanValue.Resize(aiNumPasses, False)
    ValueChange.Resize(aiNumPasses, False)
    ValuePercentChange.Resize(aiNumPasses, False)

    'FittedValue and FittedPassCount will receive units in the ComputeResults()
    FittedValue.NumericInfo.InitializeUnits(aoNumericInfo)
    MeanValue.NumericInfo.InitializeUnits(aoNumericInfo)
    NumPasses = aiNumPasses
  End Sub

  ''' <summary>
  ''' Inserts an empty pass at index 0 of the six per-pass arrays. Each array is rebuilt one element
  ''' longer, its old values copied in from index 1, and the new first slot left at the type default
  ''' (0, 0.0 or the default Date). With NumPasses = 3, each new array has 4 elements, old entries
  ''' land at 1 to 3, and NumPasses becomes 4. The fitted arrays are not shifted.
  ''' </summary>
  Friend Sub PrependPass()
    ' New Int32(NumPasses) declares an upper bound of NumPasses, so the array holds NumPasses + 1
    ' elements.
    Dim lafResults As Int32() = New Int32(Me.NumPasses) {} '+1 element
    ElapsedMinutes.CopyTo(lafResults, 1)
    ElapsedMinutes.SetValues(lafResults)

    lafResults = New Int32(Me.NumPasses) {} '+1 element
    PassCount.CopyTo(lafResults, 1)
    PassCount.SetValues(lafResults)

    Dim ltResults1 As DateTime() = New Date(NumPasses) {}
    Timestamp.CopyTo(ltResults1, 1)
    Timestamp.SetValues(ltResults1)

    Dim value As Single() = New Single(NumPasses) {}
    ValueChange.CopyTo(value, 1)
    ValueChange.SetValues(value)

    value = New Single(NumPasses) {}
    ValuePercentChange.CopyTo(value, 1)
    ValuePercentChange.SetValues(value)

    Dim result As Double() = New Double(NumPasses) {}
    MeanValue.CopyTo(result, 1)
    MeanValue.SetValues(result)

    ' Incremented last so every allocation above uses the old count as its upper bound.
    Me.NumPasses += 1
  End Sub

  Friend Sub SetUnitSystem(abMetric As Boolean)
    Properties.SetUnitSystem(abMetric)
  End Sub
#End Region

#Region "Private Enums"
  ''' <summary>
  ''' Ids keying the collection entries; they only need to be distinct within this class.
  ''' </summary>
  Private Enum eProperty
    MeanValues = 1
    FittedPassCounts = 2
    FittedValues = 3
    PassCount = 4
    Timestamp = 5
    ValueChange = 6
    ValuePercentChange = 7
    ElapsedMinutes = 8
  End Enum
#End Region

End Class
