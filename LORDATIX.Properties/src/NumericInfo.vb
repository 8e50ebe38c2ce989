Imports System.ComponentModel
Imports System.Globalization
Imports LORDATIX.Common
Imports LORDATIX.Units

''' -----------------------------------------------------------------------------
''' <summary>
'''   Provides all necessary components for a numeric property type.
''' </summary>
''' <remarks>
'''   Is a part of the property, but not a property itself.
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class NumericInfo

    ''' <summary>
    ''' Gets or sets flag determining if the display format must be rebuilt.
    ''' </summary>
    Friend Property UpdateDisplayFormat As Boolean

    ''' <summary>
    ''' Gets or sets flag determining if the display format is still the shared culture format.
    ''' </summary>
    Private Property OriginalDisplayFormat As Boolean = True

    ''' <summary>
    ''' Until the first rebuild this is the current culture's own format object. A private copy
    ''' is made before any digits are changed.
    ''' </summary>
    Private moDisplayFormat As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the number format used to display the values.
    ''' </summary>
    ''' <remarks>
    ''' The number of decimal digits is taken from the property, otherwise from the unit.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property DisplayFormat As NumberFormatInfo
        Get
            ' The format is rebuilt lazily. The flag is set by the NumberDecimalDigits and Unit
            ' setters and by each InitializeUnits.
            If UpdateDisplayFormat Then

                ' Use a private copy of the culture format.
                If OriginalDisplayFormat Then
                    ' The culture is captured once, at the first rebuild; later culture
                    ' changes are not picked up.
                    moDisplayFormat = New CultureInfo(CultureInfo.CurrentCulture.Name).NumberFormat
                    OriginalDisplayFormat = False
                End If

                ' Set the number of decimal places.
                If HasUnits Then
                    ' -1 means use the unit's digits; for example, a unit with 3 decimal
                    ' digits gives 3. Without units and with -1, the copied culture digits are
                    ' left unchanged.
                    If NumberDecimalDigits = -1 Then
                        moDisplayFormat.NumberDecimalDigits = Unit.DecimalDigits
                    Else
                        moDisplayFormat.NumberDecimalDigits = NumberDecimalDigits
                    End If
                ElseIf NumberDecimalDigits <> -1 Then
                    moDisplayFormat.NumberDecimalDigits = NumberDecimalDigits
                End If

                UpdateDisplayFormat = False

            End If

            Return moDisplayFormat
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets flag determining if the display format should respect the number
    ''' of decimal places defined outside the property or the number of decimal places
    ''' defined by the property itself.
    ''' </summary>
    ''' <value>True to respect the application definition, false to respect the property definition.</value>
    ''' <returns>Retreives the flag.</returns>
    ''' <remarks>
    ''' Suitable for precision defined in a grid or output.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property EnforcePrecision As Boolean

    ''' <summary>
    ''' Gets or sets the number of decimal digits, or -1 to use the unit definition.
    ''' </summary>
    Public Property NumberDecimalDigits As Integer
        Get
            Return miNumberDecimalDigits
        End Get
        Set(ByVal value As Integer)
            miNumberDecimalDigits = value
            UpdateDisplayFormat = True
        End Set
    End Property
    ''' <summary>
    ''' -1 means no precision of its own.
    ''' </summary>
    Private miNumberDecimalDigits As Integer = -1

    ''' <summary>
    ''' Gets the default metric unit.
    ''' </summary>
    Public Property DefaultMetricUnit As Unit
        Get
            Return mDefaultMetricUnit
        End Get
        Private Set(ByVal value As Unit)
            mDefaultMetricUnit = value
        End Set
    End Property
    Private mDefaultMetricUnit As Unit

    ''' <summary>
    ''' Gets the default US customary unit.
    ''' </summary>
    Public Property DefaultUSCSUnit As Unit
        Get
            Return mDefaultUSCSUnit
        End Get
        Private Set(ByVal value As Unit)
            mDefaultUSCSUnit = value
        End Set
    End Property
    Private mDefaultUSCSUnit As Unit

    ''' <summary>
    ''' Gets the current unit.
    ''' </summary>
    Public Property Unit As Unit
        Get
            Return mUnit
        End Get
        Friend Set(ByVal value As Unit)
            mUnit = value
            UpdateDisplayFormat = True
        End Set
    End Property
    Private mUnit As Unit

    ''' <summary>
    ''' Gets flag determining if the numeric has a unit.
    ''' </summary>
    Public ReadOnly Property HasUnits As Boolean
        Get
            ' A unit with ID 0 counts as no unit.
            Return mUnit IsNot Nothing AndAlso mUnit.ID <> 0
        End Get
    End Property

    ''' <summary>
    ''' Initializes the units with the current unit set to the metric or the US customary default.
    ''' </summary>
    Public Sub InitializeUnits(ByVal abCurrentIsMetric As Boolean, ByVal aiDefaultUSCS As eUnit, ByVal aiDefaultMetric As eUnit)
        DefaultUSCSUnit = UnitConversion.Units(aiDefaultUSCS)
        DefaultMetricUnit = UnitConversion.Units(aiDefaultMetric)
        If abCurrentIsMetric Then
            mUnit = DefaultMetricUnit
        Else
            mUnit = DefaultUSCSUnit
        End If
        UpdateDisplayFormat = True
    End Sub

    ''' <summary>
    ''' Initializes the current and the default units.
    ''' </summary>
    Public Sub InitializeUnits(ByVal aiCurrent As eUnit, ByVal aiDefaultUSCS As eUnit, ByVal aiDefaultMetric As eUnit)
        mUnit = UnitConversion.Units(aiCurrent)
        DefaultUSCSUnit = UnitConversion.Units(aiDefaultUSCS)
        DefaultMetricUnit = UnitConversion.Units(aiDefaultMetric)
        UpdateDisplayFormat = True
    End Sub

    ''' <summary>
    ''' Initializes all units to a single unit.
    ''' </summary>
    Public Sub InitializeUnits(ByVal aiCurrent As eUnit)
        ' Both defaults equal the current unit, so SetUnitSystem never converts.
        mUnit = UnitConversion.Units(aiCurrent)
        DefaultUSCSUnit = mUnit
        DefaultMetricUnit = mUnit
        UpdateDisplayFormat = True
    End Sub

    ''' <summary>
    ''' Initializes the units and the precision from another numeric.
    ''' </summary>
    Public Sub InitializeUnits(ByVal aoProperty As NumericInfo)
        ' Units are copied only when the source has them, and precision only when it is not
        ' -1. Otherwise this instance keeps its own values.
        If aoProperty.HasUnits Then
            mUnit = aoProperty.Unit
            DefaultUSCSUnit = aoProperty.DefaultUSCSUnit
            DefaultMetricUnit = aoProperty.DefaultMetricUnit
        End If
        If aoProperty.NumberDecimalDigits <> -1 Then
            NumberDecimalDigits = aoProperty.NumberDecimalDigits
        End If
        UpdateDisplayFormat = True
    End Sub

    ''' <summary>
    ''' Gets the precision defined by the property or its unit, or -1 if none is defined.
    ''' </summary>
    Friend ReadOnly Property DefinedPrecision As Integer
        Get
            ' Order of precedence is own digits, then the unit's digits. This tests Unit Is
            ' Nothing rather than HasUnits, so a unit with ID 0 still supplies its digits.
            If NumberDecimalDigits <> -1 Then
                Return NumberDecimalDigits
            ElseIf Unit Is Nothing Then
                Return -1
            Else
                Return Unit.DecimalDigits
            End If
        End Get
    End Property

End Class
