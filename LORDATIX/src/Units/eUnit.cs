namespace LORDATIX.Units
{
	/// <summary>
	/// Units of measure. The callers spell many units several ways; every spelling of one unit is an
	/// alias with that unit's value, so one unit has one number (values are stored in files).
	/// Names ending in Quantity, and Location/Temperature/Frequency/..., keep their own values; most
	/// have the size of the unit their callers store the quantity in (UnitConversion lists them).
	/// </summary>
	public enum eUnit
	{
		None = 0, Undefined = None, NotSet = None, UNKNOWN = None, eNone = None,

		// Distance
		Meters = 1, Meter = Meters, MeterDistance = Meters, DistanceMeter = Meters, Distance_m = Meters, Distance_Meter = Meters,
		eMetres = Meters, U_METER = Meters, m = Meters, FIRST_DISTANCE = Meters,
		Feet = 2, Foot = Feet, Length_ft = Feet, Distance_ft = Feet, DistanceFoot = Feet, U_FOOT = Feet, INTFT = Feet,
		InternationalFoot = Feet, FeetInternational = Feet,
		USFeet = 3, USFoot = USFeet, SurveyFoot = USFeet, USSurveyFoot = USFeet, FeetUSSurvey = USFeet, uFeet = USFeet,
		Inches = 4, Inch = Inches, eInches = Inches,
		Millimeters = 5, Millimeter = Millimeters, MillimeterChange = Millimeters,
		Centimeters = 6, Centimetre = Centimeters, cm = Centimeters,
		Kilometers = 7, kilometer = Kilometers,
		Miles = 8, mile = Miles,
		Mils = 9, Distance_Thou = Mils,
		eSmallInches = 15,
		FeetSinceOrigin = 10,
		FeetAndInchesInternational = 11,
		XCHFT = 12,
		OregonDefinedUnit = 13,
		InchChange = 14,

		// Area
		SquareMeter = 20, Meter2 = SquareMeter, Area_m2 = SquareMeter,
		SquareFeet = 21, Foot2 = SquareFeet, Area_ft2 = SquareFeet, SqrtFeet = SquareFeet,
		AcresMetric = 22,

		// Velocity
		MetersPerHour = 30, DistanceMeterPerHour = MetersPerHour,
		KilometerPerHour = 31, kph = KilometerPerHour, eKilometresPerHour = KilometerPerHour,
		DistanceKilometerPerHour = KilometerPerHour, Kilometer_per_hour = KilometerPerHour,
		MilePerHour = 32, mph = MilePerHour, eMilesPerHour = MilePerHour,
		MetersPerSecond = 33,
		InchPerSecond = 34,
		FeetPerMinute = 35,

		// Temperature and temperature differences
		Celsius = 40, DegreeCels = Celsius, DegreesCelsius = Celsius, DegreeCelsius = Celsius, eCelsius = Celsius, CELSI = Celsius,
		Fahrenheit = 41, DegreeFahr = Fahrenheit, DegreeFahrenheit = Fahrenheit, FAHRE = Fahrenheit,
		CelsiusDelta = 42, TEMP_CELSIUS_DEGREES_FROM_ABS_ZERO = CelsiusDelta,
		FahrenheitDelta = 43, TEMP_FAHRENHEIT_DEGREES_FROM_ABS_ZERO = FahrenheitDelta,

		// Time and frequency
		Second = 50, SECON = Second,
		Minutes = 51,
		Hertz = 52, eHertz = Hertz, HertzUS = Hertz,
		VibrationsPerMinute = 53,
		StampsMinute = 54,

		// Ratios and counts
		Percent = 60, PERCE = Percent,
		PercentFull = 61,
		PercentageOfChange = 62,
		PercentageOfChange_Incremental = 63,
		PercentPassGreater = 64,
		Passes_pass = 65,

		// Pressure
		PSI = 70, PSIG = PSI, PoundPerSquareInch = PSI,
		KiloPa = 71, kPa = KiloPa,
		MegaPa = 72, MegaPascal = MegaPa,
		Pa = 73,
		KSI = 74,
		MegaNewtonPerSQMeters = 75,

		// Mass
		LBMass = 80, Kilogram = 81, MetricTonne = 82, Slug = 83, Ton = 84,

		// Density
		PoundPerCubicFoot = 90, PoundsPerFoot3 = PoundPerCubicFoot,
		KilogramPerCubicMeter = 91,
		GramPerCubicCentimeter = 92,
		TonsPerMeter3 = 93,

		// Force and energy
		Kilonewton = 100,
		NewtonsPerKiloNewton = 101,
		KiloJoules = 102,
		kFlbs = 103,

		// Plane angle
		PlaneAngleDegrees = 110, Degree = PlaneAngleDegrees, DecimalDegrees = PlaneAngleDegrees,
		PlaneAngleRadians = 111,
		URadian = 112,

		// Slope and strain
		MeterPerMeter = 120, InchPerInch = MeterPerMeter,
		MetersPerKM = 121,
		InchesPerMile = 122,
		MillimeterPerMeter = 123,
		MillimetersPerKilometer = 124,

		// Electrical
		MilliSiemensPerMeter = 130, MilliSiemensPerFeet = 131,
		FaradPerMeter = 132, FaradPerFeet = 133,

		// Maturity, PSD, specific weight
		DegreeCHours = 140, DegreeFHours = 141,
		CyclePerMeter = 150, CyclePerFeet = 151,
		MeterPerCycle = 152, FeetPerCycle = 153,
		SQMeterMeterPerCycle = 154, SQFeetFeetPerCycle = 155,
		SpcWtMPaPerMeter = 160, SpcWtPsiPerInch = 161,

		// Quantities whose unit is carried by the data
		Location = 200, CoordinateQuantity = 201, DistanceQuantity = 202, HeightQuantity = 203,
		SeparationHeightQuantity = 204, SampleAreaQuantity = 205, VelocityQuantity = 206,
		DistancePerTime = 207, DistancePerFrequency = 208, DEFAULT_VELOCITY = DeltaTemperature /* the semivariogram's standard deviation thresholds */,
		Temperature = 210, DeltaTemperature = 211, Frequency = 212, Level = 213
	}

	/// <summary>Categories of units that convert into each other.</summary>
	public enum eUnitCategory
	{
		None = 0, Distance, Mass, PCCMaturityTempTimeFactor, PSDAcceleration, PSDElevation, PSDSlopeWaveNumber,
		PlaneAngle, Pressure, Slope, SpecificWeight, Temperature, TemperatureDifference, Area, Velocity, Time,
		Frequency, Ratio, Density, Force, Energy, Electrical
	}

	/// <summary>How Unit.ToString writes a unit. Spellings of one layout share one value.</summary>
	public enum UnitFormat
	{
		/// <summary>"m"</summary>
		Symbol = 0, UnitSymbol = Symbol, UnitOnly = Symbol, Abbreviation = Symbol, ShortName = Symbol,
		/// <summary>"meters"</summary>
		Full = 1, UnitNameOnly = Full, unitLongText = Full,
		/// <summary>" (m)", appended to a caption</summary>
		SymbolInParentheses = 2, MeasurePostfix = SymbolInParentheses, UnitNameOnlyAbbreviated = SymbolInParentheses,
		Short = SymbolInParentheses, Standard = SymbolInParentheses, Compact = SymbolInParentheses,
		DisplayShort = SymbolInParentheses, FullAbbreviation = SymbolInParentheses, unitShortText = SymbolInParentheses,
		/// <summary>" m"</summary>
		SpaceAndUnit = 3
	}
}
