using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents an Distance in English or Metric units.</summary>
  public sealed class Distance : UnitCategory
  {
    #region   Global Constants/Variables/Enumerations

    // inches to other distance categories
    internal const Double InchesToCentimeters = 2.54;
    /// <summary>
    /// One twelfth of a foot; 12 inches make 1 foot.
    /// </summary>
    private const Double InchesToFeet = 0.08333333333333333;
    /// <summary>
    /// 1 / 63360, because 12 in/ft × 5280 ft/mi gives 63360 inches per mile.
    /// </summary>
    private const Double InchesToMiles = 0.000015782828282828282828282828282829;
    /// <summary>
    /// 2.54 cm per inch divided by 100000 cm per kilometer gives 0.0000254.
    /// </summary>
    private const Double InchesToKilometers = 0.0000254;

    /// <summary>
    /// Feet to inches is the exact inverse of InchesToFeet.
    /// </summary>
    private const Double cFTtoIn = 12;
    private const Double FeetToCentimeters = 30.48;

    // feet to other distance categories
    private const Double FeetToMiles = 0.00018939393939393939393939393939394;
    /// <summary>
    /// 12 inches × 25.4 mm per inch gives 304.8 mm per foot.
    /// </summary>
    private const Double FeetToMillimeters = 304.8;
    /// <summary>
    /// 0.3048 m / 1000; the trailing digits come from binary rounding of that division.
    /// </summary>
    private const Double FeetToKilometers = 0.00030480000000000004;

    // Feet
    internal const Double cFTtoM = 0.3048;
    /// <summary>
    /// Reciprocal of cFTtoM: 1 / 0.3048 ≈ 3.28084 feet per meter.
    /// </summary>
    internal const Double cMtoFT = 3.280839895013123;

    // millimeters to other distance categories
    private const Double MMtoFT = 0.0032808398950131233;
    /// <summary>
    /// 1 / 1609344, the number of millimeters in one mile.
    /// </summary>
    private const Double MMtoMiles = 0.000000621371192237334;

    // UsFeet
    private const double UsFootToFoot = 1.000002000004;
    /// <summary>
    /// Survey-foot length divided by 5280 international feet per mile.
    /// </summary>
    private const double UsFootToMiles = 0.00018939431818257575684418618676572;
    /// <summary>
    /// 1200 / 3937 ≈ 0.3048006096 m per survey foot.
    /// </summary>
    private const double UsFootToMeters = 0.3048006096012192;
    /// <summary>
    /// 3937 / 1200 ≈ 3.2808333 survey feet per meter.
    /// </summary>
    private const double cMtoUSFT = 3.2808333333333333;
    /// <summary>
    /// 0.3048 / (1200 / 3937) ≈ 0.999998 survey feet per international foot.
    /// </summary>
    private const double cFTtoUSFT = 0.999998;

    // Meters
    internal const Double INtoM = 0.0254;
    /// <summary>
    /// Reciprocal of INtoM: 1 / 0.0254 ≈ 39.37 inches per meter.
    /// </summary>
    internal const Double MtoIn = 39.37007874015748;

    //Inches
    private const Double cINtoMM = 25.4;

    // other distance categories to centimeters
    internal const Double CentimeterToInch = 0.39370078740157477;
    /// <summary>
    /// A mil is one thousandth of an inch, so 1 mil = 0.001 in and 1 in = 1000 mils.
    /// </summary>
    private const double cMilsToIn = 0.001;
    private const double cInToMils = 1000;

    // meters to other distance categories
    private const Double MetersToCentimeters = 100d;

    /// <summary>
    /// Centimeter ratios are powers of ten: 10 mm per cm and 0.01 m per cm.
    /// </summary>
    private const Double cCMtoMM = 10;
    private const Double cCMtoM = 0.01;

    /// <summary>
    /// The value is written as a float literal, but 1,000,000 is exactly representable, so the
    /// widened double loses nothing.
    /// </summary>
    private const Double cKMtoMM = 1000000.0f;

    // millimeters
    internal const Double MMtoM = .001;
    /// <summary>
    /// 1 mm = 0.001 m and 1 m = 0.001 km, so 1 mm = 0.000001 km.
    /// </summary>
    private const Double MMtoKM = 0.000001;

    // millimeters to other distance categories
    private const Double MillimetersToCentimeters = 0.1;
    /// <summary>
    /// 1 / 25.4 inches per millimeter.
    /// </summary>
    internal const Double MillimetersToInches = 0.03937007874015748;

    // meters to other distance categories
    internal const Double MetersToMillimeters = 1000;
    /// <summary>
    /// 1 m = 0.001 km.
    /// </summary>
    internal const Double MetersToKilometers = 0.001;

    // kilometers
    internal const Double cKMtoM = 1000.0f;
    /// <summary>
    /// 1 / 1609.344 miles per meter.
    /// </summary>
    internal const Double MtoMiles = 0.0006213711922373339;

    // kilometers to other distance categories
    internal const Double KMtoMiles = .6213711922373339993637558845;
    /// <summary>
    /// 1000 m × 3.280839895 ft/m ≈ 3280.84 feet per kilometer.
    /// </summary>
    internal const Double KMtoFeet = 3280.839895013123;

    //miles
    internal const Double MilesToInches = 63360;
    /// <summary>
    /// 5280 ft × 0.3048 m/ft = 1609.344 m exactly.
    /// </summary>
    internal const Double MilesToMeters = 1609.344;
    internal const Double MilesToKM = 1.609344;
    /// <summary>
    /// 1609.344 m × 1000 mm/m = 1609344 mm.
    /// </summary>
    private const Double MilesToMillimeters = 1609344.0;

    /// <summary>
    /// 5280 feet per mile and its reciprocal; cFeetToMiles holds the same value as FeetToMiles.
    /// </summary>
    private const double cMilesToFeet = 5280;
    private const double cFeetToMiles = 0.00018939393939393939393939393939394; // 1 / 5280;
    #endregion


    //********************************************************************************************
    /// <summary>Default constructor</summary>
    //********************************************************************************************
    internal Distance() : base(eUnitCategory.Distance, "Distance") { }


    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one distance unit
    /// to another.
    /// </summary>
    /// <param name="aiOldUnit">The original distance unit.</param>
    /// <param name="aiNewUnit">The new distance unit.</param>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Any unit pair that is not listed, including a unit converted to itself, returns 0.0. Each
      // pair is tested in one direction only, so adding the reverse of a pair needs its own
      // branch.
      double lfScaleFactor = 0.0;

      //convert from Feet to other units
      if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Meters) { lfScaleFactor = cFTtoM; }
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Centimeters) { lfScaleFactor = FeetToCentimeters; }
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Kilometers) { lfScaleFactor = FeetToKilometers; }
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = FeetToMillimeters; }

      //convert from Miles to other units
      else if (aiOldUnit == eUnit.Miles && aiNewUnit == eUnit.Feet) { lfScaleFactor = cMilesToFeet; }
      else if (aiOldUnit == eUnit.Miles && aiNewUnit == eUnit.Inches) { lfScaleFactor = MilesToInches; }
      else if (aiOldUnit == eUnit.Miles && aiNewUnit == eUnit.Meters) { lfScaleFactor = MilesToMeters; }
      else if (aiOldUnit == eUnit.Miles && aiNewUnit == eUnit.Kilometers) { lfScaleFactor = MilesToKM; }
      else if (aiOldUnit == eUnit.Miles && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = MilesToMillimeters; }

      //convert from Meters to other units
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Feet) { lfScaleFactor = cMtoFT; }
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Miles) { lfScaleFactor = MtoMiles; }
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Kilometers) { lfScaleFactor = MetersToKilometers; }
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Centimeters) { lfScaleFactor = MetersToCentimeters; }
      // Convert from USFeet to other units
      else if (aiOldUnit == eUnit.USFeet && aiNewUnit == eUnit.Meters) { lfScaleFactor = UsFootToMeters; }
      else if (aiOldUnit == eUnit.USFeet && aiNewUnit == eUnit.Miles) { lfScaleFactor = UsFootToMiles; }
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.USFeet) { lfScaleFactor = cMtoUSFT; }
      //convert from Inches to other units
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Meters) { lfScaleFactor = INtoM; }
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Kilometers) { lfScaleFactor = InchesToKilometers; }
      //convert from Meters to other other units
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Inches) { lfScaleFactor = MtoIn; }
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = cINtoMM; }

      //convert from Millimeters to other units
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Centimeters) { lfScaleFactor = MillimetersToCentimeters; }
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Inches) { lfScaleFactor = MillimetersToInches; }
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Feet) { lfScaleFactor = MMtoFT; }
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Miles) { lfScaleFactor = MMtoMiles; }
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Meters) { lfScaleFactor = MMtoM; }
      else if (aiOldUnit == eUnit.Millimeters && aiNewUnit == eUnit.Kilometers) { lfScaleFactor = MMtoKM; }

      //convert from Feet to other units
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Inches) { lfScaleFactor = cFTtoIn; }
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.Miles) { lfScaleFactor = FeetToMiles; }

      //convert from Inches to other units
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Feet) { lfScaleFactor = InchesToFeet; }
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Miles) { lfScaleFactor = InchesToMiles; }

      //Convert from mills to Inches
      else if (aiOldUnit == eUnit.Mils && aiNewUnit == eUnit.Inches) { lfScaleFactor = cMilsToIn; }
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Mils) { lfScaleFactor = cInToMils; }
      else if (aiOldUnit == eUnit.Inches && aiNewUnit == eUnit.Centimeters) { lfScaleFactor = InchesToCentimeters; }

      //Convert from Centimeters to Inches
      else if (aiOldUnit == eUnit.Centimeters && aiNewUnit == eUnit.Inches) { lfScaleFactor = CentimeterToInch; }
      else if (aiOldUnit == eUnit.Centimeters && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = cCMtoMM; }
      else if (aiOldUnit == eUnit.Centimeters && aiNewUnit == eUnit.Meters) { lfScaleFactor = cCMtoM; }

      //convert from Kilometers to other units
      else if (aiOldUnit == eUnit.Kilometers && aiNewUnit == eUnit.Meters) { lfScaleFactor = cKMtoM; }
      else if (aiOldUnit == eUnit.Kilometers && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = cKMtoMM; }
      else if (aiOldUnit == eUnit.Kilometers && aiNewUnit == eUnit.Miles) { lfScaleFactor = KMtoMiles; }
      else if (aiOldUnit == eUnit.Kilometers && aiNewUnit == eUnit.Feet) { lfScaleFactor = KMtoFeet; }

      //convert from Meters to other units
      else if (aiOldUnit == eUnit.Meters && aiNewUnit == eUnit.Millimeters) { lfScaleFactor = MetersToMillimeters; }
      //convert from Feet to other units
      else if (aiOldUnit == eUnit.Feet && aiNewUnit == eUnit.USFeet) { lfScaleFactor = cFTtoUSFT; }
      else if (aiOldUnit == eUnit.USFeet && aiNewUnit == eUnit.Feet) { lfScaleFactor = UsFootToFoot; }

      // Branch order does not matter, because no (old, new) pair is tested twice.
      return lfScaleFactor;
    }


    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one distance unit
    /// to another.
    /// </summary>
    /// <param name="aiOldUnit">The original distance unit.</param>
    /// <param name="aiNewUnit">The new distance unit.</param>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The single-precision factor is the double factor cast to float, so an unsupported pair
      // also returns 0 here.
      return (float)CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);
    }
  }
}
