using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a PCC Maturity Temp-Time Factor in English or Metric units.</summary>
  public sealed class Maturity : UnitCategory
  {
    /// <summary>
    /// A temperature difference of 1 °C equals 1.8 °F, and 1 °F equals 5/9 °C. Only the ratio is
    /// used, with no 32-degree offset, because degree-hours measure temperature intervals.
    /// </summary>
    private const float cfDeltaCtoF = 1.800f;
    private const float cfDeltaFtoC = 0.5555556f;

    //************************************************************************************************
    /// <summary>Default constructor</summary>
    //************************************************************************************************
    internal Maturity() : base(eUnitCategory.PCCMaturityTempTimeFactor, "PCC Maturity Temp-Time Factor") {}


    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PCC Maturity Temp-Time
    /// Factor unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The double path widens the float constants, so the result carries float precision:
      // 0.5555556f widens to about 0.55555558, not exactly 5/9.
      if (aiOldUnit == eUnit.DegreeFHours && aiNewUnit == eUnit.DegreeCHours)
        return System.Convert.ToDouble(cfDeltaFtoC);
      else if (aiOldUnit == eUnit.DegreeCHours && aiNewUnit == eUnit.DegreeFHours)
        return System.Convert.ToDouble(cfDeltaCtoF);

      // Any other pair, including identical units, returns 0.
      return 0.0;
    }


    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one PCC Maturity Temp-Time
    /// Factor unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Returns the float constants directly, so this matches the double path after widening.
      if (aiOldUnit == eUnit.DegreeFHours && aiNewUnit == eUnit.DegreeCHours)
        return cfDeltaFtoC;
      else if (aiOldUnit == eUnit.DegreeCHours && aiNewUnit == eUnit.DegreeFHours)
        return cfDeltaCtoF;

      // Any other pair, including identical units, returns 0.
      return 0f;
    }
  }
}
