using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a PSD Slope in English or Metric units.</summary>
  public sealed class PSDSlope : UnitCategory
  {
    /// <summary>
    /// Feet per meter: 1 / 0.3048 ≈ 3.28084.
    /// </summary>
    private const double MeterPerCycleToFeetPerCycle = 3.280839895013123;

    //* ********************************************************************************************
    /// <summary>Default constructor</summary>
    //* ********************************************************************************************
    internal PSDSlope() : base(eUnitCategory.PSDSlopeWaveNumber, "PSD Slope") { }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD slope unit to
    /// another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //* ********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Only meters-per-cycle to feet-per-cycle is supported; the reverse pair returns 0.
      if (aiOldUnit == eUnit.MeterPerCycle && aiNewUnit == eUnit.FeetPerCycle)
        return MeterPerCycleToFeetPerCycle;

      // Any other pair, including identical units, returns 0.
      return 0.0;
    }


    //* ********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PSD slope unit to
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
