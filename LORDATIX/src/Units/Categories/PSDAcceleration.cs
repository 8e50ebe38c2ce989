using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a PSD Acceleration in English or Metric units.</summary>
  public sealed class PSDAcceleration : UnitCategory
  {
    /// <summary>
    /// These values are the meter/foot length ratios applied to per-cycle units exactly as written.
    /// </summary>
    private const double CyclePerFeetToCyclePerMeter = 3.280839895013123;
    private const double CyclePerMeterToCyclePerFeet = 0.3048;

    //* ********************************************************************************************
    /// <summary>Default constructor</summary>
    //* ********************************************************************************************
    internal PSDAcceleration() : base(eUnitCategory.PSDAcceleration, "PSD Acceleration") { }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD acceleration unit to
    /// another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //* ********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Supports only the cycles-per-foot ↔ cycles-per-meter pair; other pairs fall through to 0.
      if (aiOldUnit == eUnit.CyclePerFeet && aiNewUnit == eUnit.CyclePerMeter)
        return CyclePerFeetToCyclePerMeter;

      else if (aiOldUnit == eUnit.CyclePerMeter && aiNewUnit == eUnit.CyclePerFeet)
        return CyclePerMeterToCyclePerFeet;

      // Any other pair, including identical units, returns 0.
      return 0.0;
    }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD acceleration unit to 
    /// another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //* ********************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The single-precision factor is the double factor rounded to float.
      return System.Convert.ToSingle(CalculateScaleFactorDouble(aiOldUnit, aiNewUnit));
    }
  }
}
