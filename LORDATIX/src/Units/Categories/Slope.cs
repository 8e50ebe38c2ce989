using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a Slope in English or Metric units.</summary>
  public sealed class Slope : UnitCategory
  {
    #region   Global Constants/Variables/Enumerations

    //*** inch/mile
    private const double InchesPerMileToMetersPerKm = 0.01578282828282828;
    /// <summary>
    /// 1 in/mi = 0.0254 m / 1609.344 m ≈ 1.578e-5 m/m. Multiplying by 1000 gives the m/km value
    /// above.
    /// </summary>
    private const double InchesPerMileToMeterPerMeter = 0.00001578282828282828;

    //***m/km
    private const double MetersPerKmToInchesPerMile = 63.36000000000001;
    //***m/m
    private const double MetersPerMeterToInchesPerMile = 63360.00000000001;
    /// <summary>
    /// mm/m to mm/km multiplies by 1000, because 1 km is 1000 m.
    /// </summary>
    private const double MMPerMeterToMMPerKM = 1000.0;

    /// <summary>
    /// 1 mm/km = 1e-6 m/m, and 1e-6 × 63360 = 0.06336 in/mi.
    /// </summary>
    private const double MMPerKmToInchesPerMile = 0.06336;


    //****** m/m
    private const double MeterPerMeterToMetersPerKilometer = 1000.0;
    /// <summary>
    /// m/m ↔ m/km scales by 1000 in each direction.
    /// </summary>
    private const double MetersPerKilometerToMeterPerMeter = 0.001;

    #endregion


    //************************************************************************************************
    /// <summary>Default constructor</summary>
    //************************************************************************************************
    internal Slope() : base(eUnitCategory.Slope, "Slope") { }


    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one slope unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Each supported pair is listed once. Pairs such as InchesPerMile to MillimetersPerKilometer
      // are not listed and return 0.
      if ((aiOldUnit == eUnit.MetersPerKM) && (aiNewUnit == eUnit.InchesPerMile))
        return MetersPerKmToInchesPerMile;

      else if ((aiOldUnit == eUnit.MeterPerMeter) && (aiNewUnit == eUnit.InchesPerMile))
        return MetersPerMeterToInchesPerMile;

      else if ((aiOldUnit == eUnit.MeterPerMeter) && (aiNewUnit == eUnit.MetersPerKM))
        return MeterPerMeterToMetersPerKilometer;

      else if ((aiOldUnit == eUnit.MetersPerKM) && (aiNewUnit == eUnit.MeterPerMeter))
        return MetersPerKilometerToMeterPerMeter;

      else if ((aiOldUnit == eUnit.InchesPerMile) && (aiNewUnit == eUnit.MeterPerMeter))
        return InchesPerMileToMeterPerMeter;

      else if ((aiOldUnit == eUnit.InchesPerMile) && (aiNewUnit == eUnit.MetersPerKM))
        return InchesPerMileToMetersPerKm;

      else if ((aiOldUnit == eUnit.MillimeterPerMeter) && (aiNewUnit == eUnit.MillimetersPerKilometer))
        return MMPerMeterToMMPerKM;


      else if ((aiOldUnit == eUnit.MillimetersPerKilometer) && (aiNewUnit == eUnit.InchesPerMile))
        return MMPerKmToInchesPerMile;
      // Any unlisted pair, including identical units, returns 0.
      return 0.0;
    }


    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one slope unit to
    /// another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The single-precision factor is the double factor rounded to float.
      return System.Convert.ToSingle(CalculateScaleFactorDouble(aiOldUnit, aiNewUnit));
    }
  }
}
