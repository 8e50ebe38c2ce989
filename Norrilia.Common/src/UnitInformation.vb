Imports Norrilia.Readers
Imports LORDATIX.Units

''' <summary>
'''     This class holds all the information related to the units to be used in view objects and exports.
''' </summary>
Public NotInheritable Class UnitInformation


#Region " Fields  "

    Private mUsingMetric As Boolean
#End Region 'Fields

#Region " Properties  "

    ''' <summary>
    '''     Gets the dictionary used to store the information related to the decimal digits
    ''' </summary>
    Public ReadOnly Property DecimalDigits As Dictionary(Of eDataSource, Integer)

    ''' <summary>
    '''     Gets the dictionary used to store the information related to the units
    ''' </summary>
    Public ReadOnly Property Units As Dictionary(Of eDataSource, eUnit)

    ''' <summary>
    '''     Gets the value specifying if the measuring system is metric
    ''' </summary>
    Public Property UsingMetric As Boolean
        Get
            Return mUsingMetric
        End Get
        Private Set(ByVal value As Boolean)
            mUsingMetric = value
        End Set
    End Property

    ''' <summary>
    '''     Gets the unit used to measure length
    ''' </summary>
    Public Property LocationUnit As eUnit

    ''' <summary>
    '''     Gets the unit used to measure area
    ''' </summary>
    Public Property Area As eUnit

#End Region 'Properties

#Region " Methods  "

    ''' <summary>
    '''     Creates a new instance of this class
    ''' </summary>
    Public Sub New()
        ' Every data source that Update writes to is added here. AccumulatedTemperature and
        ' Amplitude start as StampsMinute, and Update never changes them. Voltage stays
        ' Undefined.
        Me._Units = New Dictionary(Of eDataSource, eUnit)(10)
        Me.Units.Add(eDataSource.Temperature, eUnit.Undefined)
        Me.Units.Add(eDataSource.DeltaTemperature, eUnit.Undefined)
        Me.Units.Add(eDataSource.Voltage, eUnit.Undefined)
        Me.Units.Add(eDataSource.ElectricalConductivity, eUnit.Undefined)
        Me.Units.Add(eDataSource.DielectricPermittivity, eUnit.Undefined)
        Me.Units.Add(eDataSource.Strain, eUnit.Undefined)
        Me.Units.Add(eDataSource.CompactionEnergy, eUnit.Undefined)
        Me.Units.Add(eDataSource.AccumulatedTemperature, eUnit.StampsMinute)
        Me.Units(eDataSource.SurfaceTemperature) = eUnit.Undefined
        Me.Units.Add(eDataSource.Amplitude, eUnit.StampsMinute)
        Me.Units.Add(eDataSource.Speed, eUnit.Undefined)

        ' Only Temperature has a digit count here, 2. Reading any other source through the
        ' indexer throws KeyNotFoundException unless it is added first.
        Me._DecimalDigits = New Dictionary(Of eDataSource, Integer)
        Me.DecimalDigits.Add(eDataSource.Temperature, 2)
    End Sub
    ''' <summary>
    ''' Area follows the distance unit, not the metric flag. Feet gives square feet and any
    ''' other unit gives square meters, so metric with Feet still yields square feet.
    ''' </summary>
    Friend Sub Update(abUsingMetric As Boolean, aiDistanceUnit As eUnit)
        Me.UsingMetric = abUsingMetric
        Me.LocationUnit = aiDistanceUnit
        ' Each branch sets the same eight sources, so switching systems replaces them all.
        ' Sources not listed keep their current units.
        If abUsingMetric Then
            Units(eDataSource.SurfaceTemperature) = eUnit.Celsius
            Units(eDataSource.Temperature) = eUnit.Celsius
            Units(eDataSource.DeltaTemperature) = eUnit.CelsiusDelta
            Units(eDataSource.ElectricalConductivity) = eUnit.MilliSiemensPerMeter
            Units(eDataSource.DielectricPermittivity) = eUnit.FaradPerMeter
            Units(eDataSource.Strain) = eUnit.MillimeterPerMeter
            Units(eDataSource.CompactionEnergy) = eUnit.KiloJoules
            Units(eDataSource.Speed) = eUnit.KilometerPerHour
        Else
            Units(eDataSource.SurfaceTemperature) = eUnit.Fahrenheit
            Units(eDataSource.Temperature) = eUnit.Fahrenheit
            Units(eDataSource.DeltaTemperature) = eUnit.FahrenheitDelta
            Units(eDataSource.ElectricalConductivity) = eUnit.MilliSiemensPerFeet
            Units(eDataSource.DielectricPermittivity) = eUnit.FaradPerFeet
            Units(eDataSource.Strain) = eUnit.InchPerInch
            Units(eDataSource.CompactionEnergy) = eUnit.kFlbs
            Units(eDataSource.Speed) = eUnit.MilePerHour
        End If
        If aiDistanceUnit = eUnit.Feet Then
            Area = eUnit.SqrtFeet
        Else
            Area = eUnit.SquareMeter
        End If
    End Sub

#End Region 'Methods

End Class
