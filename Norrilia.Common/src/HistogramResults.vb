' Holds a histogram in a private PropertyCollection. It has per-bin middle bounds, statistic and
' cumulative percentages, a total percent bad, two capped flags and the source's data ID. The
' private constructor registers the items and gives Statistic and Cumulative percent units. The
' Friend constructor chains to it, gives MiddleBounds the source's unit when there is one, sizes
' the three arrays and records the data ID. SetUnitSystem uses that data ID to look up a new unit
' for MiddleBounds.
Imports LORDATIX
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class HistogramResults

#Region " Declarations "

  ''' <summary>
  ''' Values are the collection keys; explicit numbers keep each key fixed regardless of member
  ''' order.
  ''' </summary>
  Private Enum eProperty
    LowerBounds = 1
    UpperBounds = 2
    Statistic = 3
    TotalPercentBad = 4
    UpperBoundCapped = 5
    LowerBoundCapped = 6
    MiddleBounds = 7
    Cumulative = 8
    DataID = 9
  End Enum

  Private _Properties As New PropertyCollection

#End Region

#Region " Properties "

  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return (Me._Properties)
    End Get
  End Property

  Public ReadOnly Property MiddleBounds As TGSingleArray
    Get
      Return (Me.Properties.ItemAsSingleArray(CUShort(eProperty.MiddleBounds)))
    End Get
  End Property

  Public ReadOnly Property Statistic As TGSingleArray
    Get
      Return (Me.Properties.ItemAsSingleArray(CUShort(eProperty.Statistic)))
    End Get
  End Property

  Public ReadOnly Property Cumulative As TGSingleArray
    Get
      Return (Me.Properties.ItemAsSingleArray(CUShort(eProperty.Cumulative)))
    End Get
  End Property

  Public ReadOnly Property TotalPercentBad As TGSingle
    Get
      Return (Me.Properties.ItemAsSingle(CUShort(eProperty.TotalPercentBad)))
    End Get
  End Property

  Public ReadOnly Property LowerBoundCapped As TGBoolean
    Get
      Return (Me.Properties.ItemAsBoolean(CUShort(eProperty.LowerBoundCapped)))
    End Get
  End Property

  Public ReadOnly Property UpperBoundCapped As TGBoolean
    Get
      Return (Me.Properties.ItemAsBoolean(CUShort(eProperty.UpperBoundCapped)))
    End Get
  End Property

  ''' <summary>
  ''' Holds the eDataSource value as an integer, which SetUnitSystem uses as its key into the unit
  ''' table.
  ''' </summary>
  Public ReadOnly Property DataID As Measurement
    Get
      Return (Me.Properties.ItemAs(Of Measurement)(CUShort(eProperty.DataID)))
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Private, so every instance is built through the sizing constructor. The items must be
  ''' registered here before any getter looks them up by key.
  ''' </summary>
  Private Sub New()

    With Me.Properties
      .Add(CUShort(eProperty.MiddleBounds), eProperty.MiddleBounds.ToString, eDataType.SingleArray)
      .Add(CUShort(eProperty.Statistic), eProperty.Statistic.ToString, eDataType.SingleArray)
      .Add(CUShort(eProperty.Cumulative), eProperty.Cumulative.ToString, eDataType.SingleArray)
      .Add(CUShort(eProperty.TotalPercentBad), eProperty.TotalPercentBad.ToString, eDataType.Single)
      .Add(CUShort(eProperty.LowerBoundCapped), eProperty.LowerBoundCapped.ToString, eDataType.Boolean)
      .Add(CUShort(eProperty.UpperBoundCapped), eProperty.UpperBoundCapped.ToString, eDataType.Boolean)
      .Add(New Measurement(CUInt(eProperty.DataID), eProperty.DataID.ToString))
    End With

    Me.Statistic.NumericInfo.InitializeUnits(eUnit.PercentFull)
    Me.Cumulative.NumericInfo.InitializeUnits(eUnit.PercentFull)

  End Sub

  Friend Sub New(ByVal aiSize As Integer, ByVal aiDataID As eDataSource, ByVal aoUnitInfo As NumericInfo)

    Me.New

    ' Sources without units leave MiddleBounds as it was registered.
    If aoUnitInfo.HasUnits Then
      Me.MiddleBounds.SetUnit(aoUnitInfo.Unit.ID, False)
    End If

    ' All three arrays get aiSize entries. A size of 10 gives 10 middle bounds, each with a
    ' matching statistic and cumulative value.
    Me.MiddleBounds.Resize(aiSize, False)
    Me.Statistic.Resize(aiSize, False)
    Me.Cumulative.Resize(aiSize, False)

    Me.DataID.SetValue(CInt(aiDataID))

  End Sub

  ''' <summary>
  ''' Only MiddleBounds changes; Statistic and Cumulative stay in percent.
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aUnits As UnitInformation)
    Dim loUnit As eUnit

    ' A unit of None counts as no unit, so MiddleBounds keeps the unit it already has. A data ID
    ' not in the table also leaves it unchanged.
    If aUnits.Units.TryGetValue(Me.DataID.GetValue, loUnit) Then
      If loUnit <> eUnit.None Then
        Me.MiddleBounds.SetUnit(loUnit, True)
      End If
    End If

  End Sub

End Class
