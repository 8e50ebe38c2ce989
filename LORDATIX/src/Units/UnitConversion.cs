/*
 * Builds one table of all units when the type is initialised and converts values between two units
 * through it. The static constructor creates one object per category, and Add records each unit in
 * Units and, when the unit has its own size, in its category's Members. ConvertScalar, the copying
 * overloads and the segment overloads all end in an in-place ConvertArray. That method asks Route
 * for the shared category object and the units whose sizes apply, then hands the values to that
 * category's Convert. Two different units convert only when both reach the same category object or
 * have the same size.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using LORDATIX.Units.Categories;

namespace LORDATIX.Units
{
	/// <summary>All units and the converting between them.</summary>
	public static class UnitConversion
	{
		/// <summary>The units by ID: UnitConversion.Units(eUnit.Meters).</summary>
		public static UnitCollection Units { get; } = new UnitCollection();

		/// <summary>
		/// Runs once, before the first use of UnitConversion; categories are created first because
		/// Add needs each category object to fill its Members list.
		/// </summary>
		static UnitConversion()
		{
			var loDistance = new Distance();
			var loMass = new Mass();
			var loPressure = new Pressure();
			var loSlope = new Slope();
			var loAngle = new PlaneAngle();
			var loSpcWt = new SpecificWeight();
			var loMaturity = new Maturity();
			var loPsdAcc = new PSDAcceleration();
			var loPsdEl = new PSDElevation();
			var loPsdSlope = new PSDSlope();
			var loTemp = new Temperature();
			// A temperature difference has no offset, only a size: 1 °C of difference is 1.8 °F of
			// difference, so a rise of 10 °C converts to 18 °F.
			var loDelta = new Linear(eUnitCategory.TemperatureDifference, "Temperature Difference", eUnit.CelsiusDelta, 1.8, eUnit.FahrenheitDelta, 1.0);
			var loArea = new Linear(eUnitCategory.Area, "Area", eUnit.SquareMeter, 1.0, eUnit.SquareFeet, 0.09290304);
			// Sizes are in meters per hour; 60 mph to km/h uses 1609.344 / 1000 = 1.609344 and
			// gives about 96.56 km/h, and 1 m/s is 3600 m/h.
			var loVelocity = new Linear(eUnitCategory.Velocity, "Velocity", eUnit.MetersPerHour, 1.0, eUnit.KilometerPerHour, 1000.0,
				eUnit.MilePerHour, 1609.344, eUnit.MetersPerSecond, 3600.0, eUnit.InchPerSecond, 91.44, eUnit.FeetPerMinute, 18.288);
			var loTime = new Linear(eUnitCategory.Time, "Time", eUnit.Second, 1.0, eUnit.Minutes, 60.0);
			// Vibrations per minute is the base here, so 1 Hz is 60 vpm.
			var loFrequency = new Linear(eUnitCategory.Frequency, "Frequency", eUnit.Hertz, 60.0, eUnit.VibrationsPerMinute, 1.0);
			var loDensity = new Linear(eUnitCategory.Density, "Density", eUnit.KilogramPerCubicMeter, 1.0, eUnit.GramPerCubicCentimeter, 1000.0,
				eUnit.TonsPerMeter3, 1000.0, eUnit.PoundPerCubicFoot, 16.018463373960138);
			var loEnergy = new Linear(eUnitCategory.Energy, "Energy", eUnit.KiloJoules, 1.0, eUnit.kFlbs, 1.3558179483314004);
			// Conductivity and permittivity share the Electrical ID but are separate objects, and
			// Route compares category objects, so mS/m never converts to F/m; 1 mS/ft comes to 1 /
			// 0.3048 ≈ 3.281 mS/m.
			var loConductivity = new Linear(eUnitCategory.Electrical, "Conductivity", eUnit.MilliSiemensPerMeter, 1.0, eUnit.MilliSiemensPerFeet, 1.0 / 0.3048);
			var loPermittivity = new Linear(eUnitCategory.Electrical, "Permittivity", eUnit.FaradPerMeter, 1.0, eUnit.FaradPerFeet, 1.0 / 0.3048);

			// id, category, metric, digits, symbol, long name[, unit whose size it has]
			Add(eUnit.None, null, true, 2, "", "");
			Add(eUnit.Meters, loDistance, true, 2, "m", "Meters");
			Add(eUnit.Feet, loDistance, false, 2, "ft", "Feet");
			Add(eUnit.USFeet, loDistance, false, 2, "US ft", "US Survey Feet");
			Add(eUnit.Inches, loDistance, false, 2, "in", "Inches");
			Add(eUnit.Millimeters, loDistance, true, 1, "mm", "Millimeters");
			Add(eUnit.Centimeters, loDistance, true, 1, "cm", "Centimeters");
			Add(eUnit.Kilometers, loDistance, true, 3, "km", "Kilometers");
			Add(eUnit.Miles, loDistance, false, 3, "mi", "Miles");
			Add(eUnit.Mils, loDistance, false, 0, "mil", "Mils");
			// Units given a last argument keep their own symbol, digits and name but convert with
			// the size of the unit named there, and they stay out of the category's Members.
			Add(eUnit.FeetSinceOrigin, loDistance, false, 2, "ft", "Feet", eUnit.Feet);
			Add(eUnit.FeetAndInchesInternational, loDistance, false, 2, "ft-in", "Feet and Inches", eUnit.Feet);
			Add(eUnit.XCHFT, loDistance, false, 2, "ch", "Chains (100 ft)", eUnit.Feet);
			Add(eUnit.OregonDefinedUnit, loDistance, true, 2, "m", "Oregon CRS Unit (m)", eUnit.Meters);
			Add(eUnit.InchChange, loDistance, false, 2, "in", "Inches", eUnit.Inches);
			Add(eUnit.eSmallInches, loDistance, false, 3, "in", "Inches", eUnit.Inches);
			Add(eUnit.SquareMeter, loArea, true, 0, "m²", "Square Meters");
			Add(eUnit.SquareFeet, loArea, false, 0, "ft²", "Square Feet");
			Add(eUnit.AcresMetric, loArea, true, 2, "m²", "Square Meters", eUnit.SquareMeter); // the coverage areas, measured on metric coordinates
			Add(eUnit.MetersPerHour, loVelocity, true, 0, "m/h", "Meters per Hour");
			Add(eUnit.KilometerPerHour, loVelocity, true, 1, "km/h", "Kilometers per Hour");
			Add(eUnit.MilePerHour, loVelocity, false, 1, "mph", "Miles per Hour");
			Add(eUnit.MetersPerSecond, loVelocity, true, 2, "m/s", "Meters per Second");
			Add(eUnit.InchPerSecond, loVelocity, false, 1, "in/s", "Inches per Second");
			Add(eUnit.FeetPerMinute, loVelocity, false, 1, "ft/min", "Feet per Minute");
			Add(eUnit.Celsius, loTemp, true, 1, "°C", "Degrees Celsius");
			Add(eUnit.Fahrenheit, loTemp, false, 1, "°F", "Degrees Fahrenheit");
			Add(eUnit.CelsiusDelta, loDelta, true, 1, "°C", "Degrees Celsius");
			Add(eUnit.FahrenheitDelta, loDelta, false, 1, "°F", "Degrees Fahrenheit");
			Add(eUnit.Second, loTime, true, 1, "s", "Seconds");
			Add(eUnit.Minutes, loTime, true, 1, "min", "Minutes");
			Add(eUnit.Hertz, loFrequency, true, 1, "Hz", "Hertz");
			Add(eUnit.VibrationsPerMinute, loFrequency, false, 0, "vpm", "Vibrations per Minute");
			// Units with a null category convert only to themselves or to None.
			Add(eUnit.StampsMinute, null, true, 0, "1/min", "Stamps per Minute");
			Add(eUnit.Percent, null, true, 1, "%", "Percent");
			Add(eUnit.PercentFull, null, true, 0, "%", "Percent");
			Add(eUnit.PercentageOfChange, null, true, 1, "%", "Percent Change");
			Add(eUnit.PercentageOfChange_Incremental, null, true, 1, "%", "Percent Change (Incremental)");
			Add(eUnit.PercentPassGreater, null, true, 1, "%", "Percent of Passes Greater");
			Add(eUnit.Passes_pass, null, true, 0, "pass", "Passes");
			Add(eUnit.PSI, loPressure, false, 1, "psi", "Pounds per Square Inch");
			Add(eUnit.KiloPa, loPressure, true, 1, "kPa", "Kilopascals");
			Add(eUnit.MegaPa, loPressure, true, 2, "MPa", "Megapascals");
			Add(eUnit.Pa, loPressure, true, 0, "Pa", "Pascals");
			Add(eUnit.KSI, loPressure, false, 2, "ksi", "Kips per Square Inch");
			Add(eUnit.MegaNewtonPerSQMeters, loPressure, true, 2, "MN/m²", "Meganewtons per Square Meter");
			Add(eUnit.LBMass, loMass, false, 1, "lb", "Pounds");
			Add(eUnit.Kilogram, loMass, true, 1, "kg", "Kilograms");
			Add(eUnit.MetricTonne, loMass, true, 2, "t", "Metric Tonnes");
			Add(eUnit.Slug, loMass, false, 2, "slug", "Slugs");
			Add(eUnit.Ton, loMass, false, 2, "ton", "Tons");
			Add(eUnit.PoundPerCubicFoot, loDensity, false, 1, "lb/ft³", "Pounds per Cubic Foot");
			Add(eUnit.KilogramPerCubicMeter, loDensity, true, 0, "kg/m³", "Kilograms per Cubic Meter");
			Add(eUnit.GramPerCubicCentimeter, loDensity, true, 3, "g/cm³", "Grams per Cubic Centimeter");
			Add(eUnit.TonsPerMeter3, loDensity, true, 3, "t/m³", "Tonnes per Cubic Meter");
			Add(eUnit.Kilonewton, null, true, 1, "kN", "Kilonewtons");
			Add(eUnit.NewtonsPerKiloNewton, null, true, 1, "N/kN", "Newtons per Kilonewton");
			Add(eUnit.KiloJoules, loEnergy, true, 1, "kJ", "Kilojoules");
			Add(eUnit.kFlbs, loEnergy, false, 1, "kft·lb", "Kilo Foot-Pounds");
			Add(eUnit.PlaneAngleDegrees, loAngle, true, 6, "°", "Degrees");
			Add(eUnit.PlaneAngleRadians, loAngle, true, 6, "rad", "Radians");
			Add(eUnit.URadian, null, true, 0, "µrad", "Microradians");
			Add(eUnit.MeterPerMeter, loSlope, true, 4, "m/m", "Meters per Meter");
			Add(eUnit.MetersPerKM, loSlope, true, 2, "m/km", "Meters per Kilometer");
			Add(eUnit.InchesPerMile, loSlope, false, 1, "in/mi", "Inches per Mile");
			Add(eUnit.MillimeterPerMeter, loSlope, true, 2, "mm/m", "Millimeters per Meter");
			Add(eUnit.MillimetersPerKilometer, loSlope, true, 0, "mm/km", "Millimeters per Kilometer");
			Add(eUnit.MilliSiemensPerMeter, loConductivity, true, 2, "mS/m", "Millisiemens per Meter");
			Add(eUnit.MilliSiemensPerFeet, loConductivity, false, 2, "mS/ft", "Millisiemens per Foot");
			Add(eUnit.FaradPerMeter, loPermittivity, true, 2, "F/m", "Farads per Meter");
			Add(eUnit.FaradPerFeet, loPermittivity, false, 2, "F/ft", "Farads per Foot");
			Add(eUnit.DegreeCHours, loMaturity, true, 0, "°C·h", "Degree Celsius Hours");
			Add(eUnit.DegreeFHours, loMaturity, false, 0, "°F·h", "Degree Fahrenheit Hours");
			Add(eUnit.CyclePerMeter, loPsdAcc, true, 3, "cycle/m", "Cycles per Meter");
			Add(eUnit.CyclePerFeet, loPsdAcc, false, 3, "cycle/ft", "Cycles per Foot");
			Add(eUnit.MeterPerCycle, loPsdSlope, true, 3, "m/cycle", "Meters per Cycle");
			Add(eUnit.FeetPerCycle, loPsdSlope, false, 3, "ft/cycle", "Feet per Cycle");
			Add(eUnit.SQMeterMeterPerCycle, loPsdEl, true, 6, "m²/(cycle/m)", "Square Meters per Cycle per Meter");
			Add(eUnit.SQFeetFeetPerCycle, loPsdEl, false, 6, "ft²/(cycle/ft)", "Square Feet per Cycle per Foot");
			Add(eUnit.SpcWtMPaPerMeter, loSpcWt, true, 3, "MPa/m", "Megapascals per Meter");
			Add(eUnit.SpcWtPsiPerInch, loSpcWt, false, 3, "psi/in", "Pounds per Square Inch per Inch");
			// Quantity names: the unit the callers store that quantity in (coordinates and locations in
			// meters; amplitude and sample sizes in inches, mm and feet; temperatures in °F as in
			// "Temperature >= 180F"; impacts per foot = vpm / (ft/min)).
			Add(eUnit.Location, loDistance, true, 2, "m", "Meters", eUnit.Meters);
			// Location, CoordinateQuantity and DistanceQuantity all have the size of Meters, so
			// converting between any two of them returns True and changes no value.
			Add(eUnit.CoordinateQuantity, loDistance, true, 2, "m", "Meters", eUnit.Meters);
			Add(eUnit.DistanceQuantity, loDistance, true, 2, "m", "Meters", eUnit.Meters);
			Add(eUnit.SeparationHeightQuantity, loDistance, false, 2, "in", "Inches", eUnit.Inches);
			Add(eUnit.HeightQuantity, loDistance, true, 1, "mm", "Millimeters", eUnit.Millimeters);
			Add(eUnit.SampleAreaQuantity, loDistance, false, 2, "ft", "Feet", eUnit.Feet);
			// Converting this quantity to Celsius reaches Temperature.Convert as Fahrenheit to
			// Celsius, so the offset applies: 180 becomes about 82.2.
			Add(eUnit.Temperature, loTemp, false, 1, "°F", "Degrees Fahrenheit", eUnit.Fahrenheit);
			Add(eUnit.DeltaTemperature, loDelta, false, 1, "°F", "Degrees Fahrenheit", eUnit.FahrenheitDelta);
			Add(eUnit.Frequency, loFrequency, false, 0, "vpm", "Vibrations per Minute", eUnit.VibrationsPerMinute);
			Add(eUnit.DistancePerTime, loVelocity, false, 1, "ft/min", "Feet per Minute", eUnit.FeetPerMinute);
			// These three get no category, an empty symbol and their enum name as long name.
			foreach (eUnit liQuantity in new[] { eUnit.VelocityQuantity, eUnit.DistancePerFrequency, eUnit.Level })
			{
				Add(liQuantity, null, true, 2, "", liQuantity.ToString());
			}
		}

		private static void Add(eUnit aiID, UnitCategory aoCategory, bool abMetric, int aiDigits, string asSymbol, string asLongName, eUnit aiScaleAs = eUnit.None)
		{
			// None as last argument means the unit has its own size.
			if (aiScaleAs == eUnit.None) aiScaleAs = aiID;
			// Only units with their own size join Members, so the units UnitCategory.TryGetFactor
			// tries as a middle step never include units that only borrow another's size.
			if (aoCategory != null && aiScaleAs == aiID) aoCategory.Members.Add(aiID);
			// Units.Add stores by ID, so adding an ID a second time replaces the earlier unit.
			Units.Add(new Unit(aiID, aoCategory, abMetric, aiDigits, asSymbol, asLongName, aiScaleAs));
		}

		/// <summary>Finds the category both units belong to and the units whose sizes they have.</summary>
		private static UnitCategory Route(eUnit aiFrom, eUnit aiTo, out eUnit aiScaleFrom, out eUnit aiScaleTo)
		{
			// An ID missing from Units yields a new category-less unit here, so such a pair gets a
			// null category.
			Unit loFrom = Units[aiFrom], loTo = Units[aiTo];
			aiScaleFrom = loFrom.ScaleAs;
			aiScaleTo = loTo.ScaleAs;
			// The category is returned only when both units hold the very same object; Feet and
			// Meters share the Distance object, while Feet and Kilogram get null.
			return loFrom.Category != null && ReferenceEquals(loFrom.Category, loTo.Category) ? loFrom.Category : null;
		}

		/// <summary>Converts one value. True when the units are the same or convertible; otherwise the output is left unchanged.</summary>
		public static bool ConvertScalar(double afIn, ref double afOut, eUnit aiFrom, eUnit aiTo)
		{
			// Wrapping the value in a one-element array gives it the same rules as ConvertArray;
			// afOut changes only on True, and when no conversion was needed it receives afIn as it
			// is.
			var laValue = new[] { afIn };
			if (!ConvertArray(laValue, aiFrom, aiTo)) return false;
			afOut = laValue[0];
			return true;
		}

		public static bool ConvertScalar(float afIn, ref float afOut, eUnit aiFrom, eUnit aiTo)
		{
			var laValue = new[] { afIn };
			if (!ConvertArray(laValue, aiFrom, aiTo)) return false;
			afOut = laValue[0];
			return true;
		}

		/// <summary>Converts the values in place. False (values unchanged) when the units do not convert into each other.</summary>
		public static bool ConvertArray(double[] aoValues, eUnit aiFrom, eUnit aiTo)
		{
			// A null array also returns True here, before Route is called.
			if (aiFrom == aiTo || aoValues == null || aiTo == eUnit.None) return true; // no unit asked for: values stay as they are
			UnitCategory loCategory = Route(aiFrom, aiTo, out eUnit liFrom, out eUnit liTo);
			// Units of the same size, such as FeetSinceOrigin and Feet, need no arithmetic.
			if (liFrom == liTo) return true;
			// False when the units share no category object, or when the category's Convert
			// reports no route between the sized units.
			return loCategory != null && loCategory.Convert(aoValues, 0, aoValues.Length, liFrom, liTo);
		}

		public static bool ConvertArray(float[] aoValues, eUnit aiFrom, eUnit aiTo)
		{
			if (aiFrom == aiTo || aoValues == null || aiTo == eUnit.None) return true; // no unit asked for: values stay as they are
			UnitCategory loCategory = Route(aiFrom, aiTo, out eUnit liFrom, out eUnit liTo);
			if (liFrom == liTo) return true;
			return loCategory != null && loCategory.Convert(aoValues, 0, aoValues.Length, liFrom, liTo);
		}

		/// <summary>Converts the source values into the target array (the source is left as it was).</summary>
		public static bool ConvertArray(double[] aoSource, double[] aoTarget, eUnit aiFrom, eUnit aiTo)
		{
			// The source is cloned so it stays as it was, and the target changes only when the
			// conversion succeeds.
			var laTemp = (double[])aoSource.Clone();
			if (!ConvertArray(laTemp, aiFrom, aiTo)) return false;
			// Only the shorter length is copied: with a 5-value source and a 3-slot target the
			// last 2 converted values are dropped, and with a longer target its extra slots keep
			// their old contents.
			Array.Copy(laTemp, aoTarget, System.Math.Min(laTemp.Length, aoTarget.Length));
			return true;
		}

		public static bool ConvertArray(float[] aoSource, float[] aoTarget, eUnit aiFrom, eUnit aiTo)
		{
			var laTemp = (float[])aoSource.Clone();
			if (!ConvertArray(laTemp, aiFrom, aiTo)) return false;
			Array.Copy(laTemp, aoTarget, System.Math.Min(laTemp.Length, aoTarget.Length));
			return true;
		}

		public static bool ConvertArray(ArraySegment<float> aoSource, float[] aoTarget, eUnit aiFrom, eUnit aiTo)
		{
			// The segment's Count values, starting at Offset, are copied into a fresh array so the
			// copying overload can clone and convert them without touching the rest of the
			// underlying array.
			var laTemp = new float[aoSource.Count];
			Array.Copy(aoSource.Array, aoSource.Offset, laTemp, 0, aoSource.Count);
			return ConvertArray(laTemp, aoTarget, aiFrom, aiTo);
		}

		public static bool ConvertArray(ArraySegment<double> aoSource, double[] aoTarget, eUnit aiFrom, eUnit aiTo)
		{
			var laTemp = new double[aoSource.Count];
			Array.Copy(aoSource.Array, aoSource.Offset, laTemp, 0, aoSource.Count);
			return ConvertArray(laTemp, aoTarget, aiFrom, aiTo);
		}
	}

	/// <summary>The units, looked up by ID (default member Item).</summary>
	public sealed class UnitCollection : IEnumerable<Unit>
	{
		private readonly Dictionary<eUnit, Unit> moUnits = new Dictionary<eUnit, Unit>();

		internal void Add(Unit aoUnit) => this.moUnits[aoUnit.ID] = aoUnit;

		public int Count => this.moUnits.Count;

		/// <summary>The unit with this ID; an unlisted value gives a unit without category that converts to nothing.</summary>
		public Unit this[eUnit aiID]
		{
			get
			{
				if (this.moUnits.TryGetValue(aiID, out Unit loUnit)) return loUnit;
				// A missing ID gets a new Unit on every call, with no category, two digits, an
				// empty symbol, the enum name as long name and itself as size, so it converts only
				// to itself or None.
				return new Unit(aiID, null, true, 2, string.Empty, aiID.ToString(), aiID);
			}
		}

		/// <summary>
		/// Enumerates the stored units straight from the dictionary's values; Unit.FromString walks
		/// this sequence to match symbols and names.
		/// </summary>
		public IEnumerator<Unit> GetEnumerator() => this.moUnits.Values.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
	}
}
