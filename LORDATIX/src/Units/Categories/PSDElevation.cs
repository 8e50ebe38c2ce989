using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a PSD Elevation in English or Metric units.</summary>
  public sealed class PSDElevation : UnitCategory
  {
    /// <summary>
    /// 3.28084³ ≈ 35.3147. Area (m²) times length (m) per cycle gives three powers of the
    /// foot-per-meter ratio.
    /// </summary>
    private const double SQMeterMeterPerCycleToSQFeetFeetPerCycle = 35.31466672148858;

    //* ********************************************************************************************
    /// <summary>Default constructor</summary>
    //* ********************************************************************************************
    internal PSDElevation() : base(eUnitCategory.PSDElevation, "PSD Elevation") { }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD elevation unit to
    /// another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //* ********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Only the metric-to-English direction is supported; the reverse pair returns 0.
      if (aiOldUnit == eUnit.SQMeterMeterPerCycle && aiNewUnit == eUnit.SQFeetFeetPerCycle)
        return SQMeterMeterPerCycleToSQFeetFeetPerCycle;

      // Any other pair, including identical units, returns 0.
      return 0.0;
    }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD elevation unit to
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
