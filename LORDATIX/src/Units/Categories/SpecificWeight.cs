using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a Specific Weight in English or Metric units.</summary>
  public sealed class SpecificWeight : UnitCategory
  {
    #region   Global Constants/Variables/Enumerations

    /// <summary>
    /// 0.006894757 MPa per psi divided by 0.0254 m per inch ≈ 0.27145 MPa/m per psi/in. The second
    /// constant is its reciprocal, ≈ 3.684.
    /// </summary>
    private const double PsiPerInchToMegaPascalPerMeter = (0.27144712598425197);
    private const double MegaPascalPerMeterToPsiPerInch = (3.6839586949909906);

    #endregion

    //* ********************************************************************************************
    /// <summary>Default constructor</summary>
    //* ********************************************************************************************
    internal SpecificWeight() : base(eUnitCategory.SpecificWeight, "Specific Weight") { }

    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one specific weight
    /// unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Only the psi/in ↔ MPa/m pair is supported.
      if (aiOldUnit == eUnit.SpcWtPsiPerInch && aiNewUnit == eUnit.SpcWtMPaPerMeter) { return PsiPerInchToMegaPascalPerMeter; }

      else if (aiOldUnit == eUnit.SpcWtMPaPerMeter && aiNewUnit == eUnit.SpcWtPsiPerInch) { return MegaPascalPerMeterToPsiPerInch; }

      // Any other pair, including identical units, returns 0.
      return 0.0;
    }

    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one specific weight
    /// unit to another.
    /// </summary>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The cast keeps the 0 fallback for unsupported pairs.
      return (float)CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);
    }

  }
}
