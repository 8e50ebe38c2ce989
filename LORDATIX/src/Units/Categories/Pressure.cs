using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents an Pressure in English or Metric units.</summary>
  public sealed class Pressure : UnitCategory
  {
    #region   Global Constants/Variables/Enumerations

    //only psi is required because UAI uses Pascal and the Legacy UI uses PSI
    private const Double cfPSItoPa = 6894.757;
    /// <summary>
    /// 6894.757 Pa / 1000 = 6.894757 kPa per psi.
    /// </summary>
    private const Double cfPSItoKPa = 6.894757;

    /// <summary>
    /// 1 / 6.894757 psi per kPa.
    /// </summary>
    private const Double cfKPatoPSI = 0.1450377438972831;

    /// <summary>
    /// 6894.757 Pa / 1,000,000 = 0.006894757 MPa per psi.
    /// </summary>
    internal const Double PsiToMegaPascal = 0.006894757;		// 1 pound per square inch = 0.00689475728 Megapascal     // Source NIST SP811.  
    /// <summary>
    /// 1 / 0.006894757 psi per MPa.
    /// </summary>
    internal const Double MegaPascalToPsi = 145.0377438972831;
    /// <summary>
    /// 1000 kPa make 1 MPa.
    /// </summary>
    private const Double cfKPatoMPa = 0.001;

    private const Double cfMPatoKPa = 1000;

    /// <summary>
    /// 1 ksi = 1000 psi, so 1000 × 0.006894757 = 6.894757 MPa. MN/m² is the same as MPa, so both
    /// unit codes share these constants.
    /// </summary>
    private const Double KsiToMPa = 6.894757;
    private const Double MPaToKsi = 0.1450377438972831;

    #endregion


    //************************************************************************************************
    /// <summary>Default constructor</summary>
    //************************************************************************************************
    internal Pressure() : base(eUnitCategory.Pressure, "Pressure") { }

    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one pressure
    /// unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Any unlisted pair, such as Pa to PSI, KSI to PSI, or identical units, returns 0.0.
      double lfScaleFactor = 0.0;

      if ((aiOldUnit == eUnit.PSI) && (aiNewUnit == eUnit.KiloPa))
        lfScaleFactor = cfPSItoKPa;

      else if ((aiOldUnit == eUnit.PSI) && (aiNewUnit == eUnit.Pa))
        lfScaleFactor = cfPSItoPa;

      else if ((aiOldUnit == eUnit.KiloPa) && (aiNewUnit == eUnit.PSI))
        lfScaleFactor = cfKPatoPSI;
      else if ((aiOldUnit == eUnit.PSI) && (aiNewUnit == eUnit.MegaPa))		// Mega Pa
        lfScaleFactor = PsiToMegaPascal;

      else if ((aiOldUnit == eUnit.MegaPa) && (aiNewUnit == eUnit.PSI))		// Mega Pa
        lfScaleFactor = MegaPascalToPsi;
      else if ((aiOldUnit == eUnit.KiloPa) && (aiNewUnit == eUnit.MegaPa))
        lfScaleFactor = cfKPatoMPa;

      else if ((aiOldUnit == eUnit.MegaPa) && (aiNewUnit == eUnit.KiloPa))
        lfScaleFactor = cfMPatoKPa;

      // KSI to (MN/m2) MegaNewton/Square Meter
      else if ((aiOldUnit == eUnit.KSI) && (aiNewUnit == eUnit.MegaNewtonPerSQMeters))
        lfScaleFactor = KsiToMPa;

      else if ((aiOldUnit == eUnit.MegaNewtonPerSQMeters) && (aiNewUnit == eUnit.KSI))
        lfScaleFactor = MPaToKsi;

      else if ((aiOldUnit == eUnit.KSI) && (aiNewUnit == eUnit.MegaPa))
        lfScaleFactor = KsiToMPa ;

      else if ((aiOldUnit == eUnit.MegaPa) && (aiNewUnit == eUnit.KSI))
        lfScaleFactor = MPaToKsi;

      // Each supported pair has exactly one branch, so branch order does not change the result.
      return lfScaleFactor;
    }


    //************************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one pressure
    /// unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //************************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The cast keeps the 0 fallback for unsupported pairs.
      return (float)CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);
    }
  }
}
