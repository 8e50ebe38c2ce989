' Keeps coverage results in a private PropertyCollection keyed by eProperty values. Most public
' properties look up their typed item by key on every get, while CategoryKey and ContainsExclusion
' are instances created by property initializers and then added to the collection. The constructor
' must register every key before any getter is used. It then sets default units and decimal digits
' and sizes the four per-bin arrays to the bin count. SetUnitSystem later moves the area and
' length items to the units of a chosen system, passing True where the constructor passed False.
Imports LORDATIX
Imports LORDATIX.Units
Imports LORDATIX.Properties

Public NotInheritable Class CoverageResults

  ''' <summary>
  ''' Members double as the UShort keys in the collection. BinPercentage is 1 and each later member
  ''' is one higher, so inserting a member renumbers every key after it.
  ''' </summary>
  Private Enum eProperty
    BinPercentage = 1
    BinCompactionArea
    BinAlignmentArea
    BinLowerPassCount
    BinUpperPassCount
    SelectionArea
    SelectionAreaCovered
    SelectionPercentCovered
    AreaCovered
    Length
    CategoryKey
    ContainsExclusion
  End Enum

#Region " Declarations "
  Private _Properties As New PropertyCollection
  ''' <summary>
  ''' Kept outside the property collection and exposed through PriceAdjustment, which anyone can
  ''' read but only this assembly can set.
  ''' </summary>
  Private mPriceAdjustment As Double
#End Region

#Region " Properties "


  ''' <summary>
  ''' Private, so callers reach items only through the typed properties below.
  ''' </summary>
  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return (Me._Properties)
    End Get
  End Property

#Region " Values and results "

  ''' <summary>
  ''' Returns the item the constructor registered under this key, sized there to one value per bin.
  ''' </summary>
  Public ReadOnly Property BinPercentage As TGSingleArray
    Get
      Return (Me.Properties.ItemAsSingleArray(CUShort(eProperty.BinPercentage)))
    End Get
  End Property

  Public ReadOnly Property BinCompactionArea As TGSingleArray
    Get
      Return (Me.Properties.ItemAsSingleArray(CUShort(eProperty.BinCompactionArea)))
    End Get
  End Property


  ''' <summary>
  ''' Lower and upper pass counts are separate Int32 arrays with the same length and the same bin
  ''' index as the area arrays.
  ''' </summary>
  Public ReadOnly Property BinLowerPassCount As TGInt32Array
    Get
      Return (Me.Properties.ItemAsInt32Array(CUShort(eProperty.BinLowerPassCount)))
    End Get
  End Property

  Public ReadOnly Property BinUpperPassCount As TGInt32Array
    Get
      Return (Me.Properties.ItemAsInt32Array(CUShort(eProperty.BinUpperPassCount)))
    End Get
  End Property

  Public ReadOnly Property SelectionArea As TGSingle
    Get
      Return (Me.Properties.ItemAsSingle(CUShort(eProperty.SelectionArea)))
    End Get
  End Property

  Public ReadOnly Property SelectionAreaCovered As TGSingle
    Get
      Return (Me.Properties.ItemAsSingle(CUShort(eProperty.SelectionAreaCovered)))
    End Get
  End Property

  Public ReadOnly Property SelectionPercentCovered As TGSingle
    Get
      Return (Me.Properties.ItemAsSingle(CUShort(eProperty.SelectionPercentCovered)))
    End Get
  End Property

  Public ReadOnly Property Length As TGSingle
    Get
      Return (Me.Properties.ItemAsSingle(CUShort(eProperty.Length)))
    End Get
  End Property

  ''' <summary>
  ''' Initializers run before the constructor body, so the instance added to the collection there is
  ''' the same one this property returns. The enum member supplies both the key and the name.
  ''' </summary>
  Public ReadOnly Property CategoryKey As TGString = New TGString(CUInt(eProperty.CategoryKey), eProperty.CategoryKey.ToString())
  Public ReadOnly Property ContainsExclusion As TGBoolean = New TGBoolean(CUInt(eProperty.ContainsExclusion), eProperty.ContainsExclusion.ToString())

  Public Property PriceAdjustment As Double
    Get
      Return (Me.mPriceAdjustment)
    End Get
    Friend Set(ByVal value As Double)
      Me.mPriceAdjustment = value
    End Set
  End Property

#End Region

#End Region

  Friend Sub New(ByVal aiBinCount As Integer)

    With Me.Properties
      ' Turned off before items are registered and not turned back on anywhere in this class.
      .AllowNotifications = False
      .Add(CUShort(eProperty.BinPercentage), eProperty.BinPercentage.ToString, eDataType.SingleArray)
      .Add(CUShort(eProperty.BinCompactionArea), eProperty.BinCompactionArea.ToString, eDataType.SingleArray)

      .Add(CUShort(eProperty.BinLowerPassCount), eProperty.BinLowerPassCount.ToString, eDataType.Int32Array)
      .Add(CUShort(eProperty.BinUpperPassCount), eProperty.BinUpperPassCount.ToString, eDataType.Int32Array)

      .Add(CUShort(eProperty.SelectionArea), eProperty.SelectionArea.ToString, eDataType.Single)
      .Add(CUShort(eProperty.SelectionAreaCovered), eProperty.SelectionAreaCovered.ToString, eDataType.Single)
      .Add(CUShort(eProperty.SelectionPercentCovered), eProperty.SelectionPercentCovered.ToString, eDataType.Single)

      .Add(CUShort(eProperty.Length), eProperty.Length.ToString, eDataType.Single)
      .Add(Me.CategoryKey)
      .Add(Me.ContainsExclusion)
    End With

    ' Default units are set with False here; SetUnitSystem sets the same items again with True.
    With Me.BinPercentage
      .SetUnit(eUnit.PercentFull, False)
    End With

    With Me.BinCompactionArea
      .SetUnit(eUnit.AcresMetric, False)
    End With

    With Me.SelectionPercentCovered
      .SetUnit(eUnit.PercentFull, False)
      ' Percent covered shows one decimal place, while the two selection areas below show whole
      ' numbers.
      .NumericInfo.NumberDecimalDigits = 1
    End With

    With Me.SelectionAreaCovered
      .SetUnit(eUnit.AcresMetric, False)
      .NumericInfo.NumberDecimalDigits = 0
    End With

    With Me.SelectionArea
      .SetUnit(eUnit.AcresMetric, False)
      .NumericInfo.NumberDecimalDigits = 0
    End With

    With Me.Length
      .SetUnit(eUnit.Feet, False)
    End With

    ' Sizing happens after the items exist. For example, 5 bins gives four arrays of length 5 that
    ' share one index per bin.
    Me.BinCompactionArea.Resize(aiBinCount, False)
    Me.BinPercentage.Resize(aiBinCount, False)
    Me.BinLowerPassCount.Resize(aiBinCount, False)
    Me.BinUpperPassCount.Resize(aiBinCount, False)

  End Sub

  ''' <summary>
  ''' BinPercentage is reset to percent because it has no unit-system counterpart. The areas take
  ''' aoUnits.Area and Length takes LocationUnit, while SelectionPercentCovered keeps the percent
  ''' unit from the constructor.
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)

    Me.BinPercentage.SetUnit(eUnit.PercentFull, True)
    Me.BinCompactionArea.SetUnit(aoUnits.Area, True)
    Me.SelectionAreaCovered.SetUnit(aoUnits.Area, True)
    Me.SelectionArea.SetUnit(aoUnits.Area, True)
    Me.Length.SetUnit(aoUnits.LocationUnit, True)

  End Sub

End Class
