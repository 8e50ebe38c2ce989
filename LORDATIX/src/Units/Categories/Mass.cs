using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents a Mass in English or Metric units.</summary>
  public sealed class Mass : UnitCategory
  {
    #region   Global Constants/Variables/Enumerations

    // standard acceleration due to gravity
    internal const Double StandardGravityMeters = 9.80665;
    /// <summary>
    /// g in ft/s²: 9.80665 / 0.3048 ≈ 32.174. This is the number of pounds-mass in one slug.
    /// </summary>
    internal const Double StandardGravityFeet = 32.17404855643044;

    // 1 pound-mass (Avoirdupois) is defined to be equal to 0.45359237 kg (Exactly)
    internal const double PoundToKilogram = 0.45359237;

    //One (short) ton equals 2000 lb
    internal const double PoundToTon = 0.0005;

    /// <summary>
    /// 0.45359237 kg / 1000; the trailing digits come from binary rounding.
    /// </summary>
    internal const double PoundToMetricTonne = 0.00045359237000000004;

    // 1 Slug = one pound-force second-squared per foot.  Thus 1 Slug = 32.174048 pound-mass.
    internal const double PoundToSlug = 0.031080950171567256;

    /// <summary>
    /// 1 / 0.45359237 pounds per kilogram.
    /// </summary>
    internal const double KilogramToPound = 2.2046226218487757302;
    /// <summary>
    /// 1 / 14.5939 slugs per kilogram.
    /// </summary>
    internal const double KilogramToSlug = 0.06852176585679176;
    /// <summary>
    /// 1 / 907.18474 short tons per kilogram.
    /// </summary>
    internal const double KilogramToTon = 0.001102311310924388;
    /// <summary>
    /// 1 kg = 0.001 tonne.
    /// </summary>
    internal const double KilogramToMetricTonne = 0.001;

    /// <summary>
    /// The tonne ratios are the kilogram ratios multiplied by 1000; for example 2.2046 lb/kg × 1000
    /// = 2204.6 lb per tonne.
    /// </summary>
    internal const double MetricTonneToKilogram = 1000;
    internal const double MetricTonneToPound = 2204.6226218487755;
    internal const double MetricTonneToSlug = 68.52176585679176;
    internal const double MetricTonneToTon = 1.1023113109243878;

    /// <summary>
    /// Same value as StandardGravityFeet; the slug-to-pound branch reads that constant instead.
    /// </summary>
    internal const double SlugToPound = 32.17404855643044;
    internal const double SlugToTon = 0.01608702427821522;
    /// <summary>
    /// 32.17404856 lb × 0.45359237 kg/lb ≈ 14.5939 kg per slug.
    /// </summary>
    internal const double SlugToKilogram = 14.593902937206364;
    internal const double SlugToMetricTonne = 0.014593902937206363;

    /// <summary>
    /// 2000 lb × 0.45359237 kg/lb = 907.18474 kg exactly.
    /// </summary>
    internal const double TonToKilogram = 907.18474;
    internal const double TonToMetricTonne = 0.90718474;
    internal const double TonToPound = 2000.0;                          // 1 (short) ton equals 2000 lb
    /// <summary>
    /// 2000 lb / 32.17404856 lb per slug ≈ 62.16 slugs per short ton.
    /// </summary>
    internal const double TonToSlug = 62.16190034313451;

    #endregion


    //********************************************************************************************
    /// <summary>Default Constructor</summary>
    //********************************************************************************************
    internal Mass() : base(eUnitCategory.Mass, "Mass") { }


    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one mass unit to another.
    /// </summary>
    /// <param name="aiOldUnit">The original mass unit.</param>
    /// <param name="aiNewUnit">The new mass unit.</param>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override Double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // initialize to an invalid value
      double lfScaleFactor = -1.00;

      // convert from pounds-mass to other units
      if (aiOldUnit == eUnit.LBMass && aiNewUnit == eUnit.Kilogram) { lfScaleFactor = PoundToKilogram; }
      else if (aiOldUnit == eUnit.LBMass && aiNewUnit == eUnit.MetricTonne) { lfScaleFactor = PoundToMetricTonne; }
      else if (aiOldUnit == eUnit.LBMass && aiNewUnit == eUnit.Slug) { lfScaleFactor = PoundToSlug; }
      else if (aiOldUnit == eUnit.LBMass && aiNewUnit == eUnit.Ton) { lfScaleFactor = PoundToTon; }

      // convert from kilograms to other units  
      else if (aiOldUnit == eUnit.Kilogram && aiNewUnit == eUnit.LBMass) { lfScaleFactor = KilogramToPound; }
      else if (aiOldUnit == eUnit.Kilogram && aiNewUnit == eUnit.MetricTonne) { lfScaleFactor = KilogramToMetricTonne; }
      else if (aiOldUnit == eUnit.Kilogram && aiNewUnit == eUnit.Slug) { lfScaleFactor = KilogramToSlug; }
      else if (aiOldUnit == eUnit.Kilogram && aiNewUnit == eUnit.Ton) { lfScaleFactor = KilogramToTon; }

      // convert from Metric Tonnes to other units
      else if (aiOldUnit == eUnit.MetricTonne && aiNewUnit == eUnit.Kilogram) { lfScaleFactor = MetricTonneToKilogram; }
      else if (aiOldUnit == eUnit.MetricTonne && aiNewUnit == eUnit.LBMass) { lfScaleFactor = MetricTonneToPound; }
      else if (aiOldUnit == eUnit.MetricTonne && aiNewUnit == eUnit.Slug) { lfScaleFactor = MetricTonneToSlug; }
      else if (aiOldUnit == eUnit.MetricTonne && aiNewUnit == eUnit.Ton) { lfScaleFactor = MetricTonneToTon; }

      // convert from slugs to other units
      else if (aiOldUnit == eUnit.Slug && aiNewUnit == eUnit.Kilogram) { lfScaleFactor = SlugToKilogram; }
      else if (aiOldUnit == eUnit.Slug && aiNewUnit == eUnit.LBMass) { lfScaleFactor = StandardGravityFeet; }
      else if (aiOldUnit == eUnit.Slug && aiNewUnit == eUnit.MetricTonne) { lfScaleFactor = SlugToMetricTonne; }
      else if (aiOldUnit == eUnit.Slug && aiNewUnit == eUnit.Ton) { lfScaleFactor = SlugToTon; }

      // convert from Ton to other units
      else if (aiOldUnit == eUnit.Ton && aiNewUnit == eUnit.Kilogram) { lfScaleFactor = TonToKilogram; }
      else if (aiOldUnit == eUnit.Ton && aiNewUnit == eUnit.LBMass) { lfScaleFactor = TonToPound; }
      else if (aiOldUnit == eUnit.Ton && aiNewUnit == eUnit.MetricTonne) { lfScaleFactor = TonToMetricTonne; }
      else if (aiOldUnit == eUnit.Ton && aiNewUnit == eUnit.Slug) { lfScaleFactor = TonToSlug; }

      // An unsupported pair returns -1, whereas the other categories shown return 0. Callers can
      // tell a missing pair apart by the negative sign.
      return lfScaleFactor;
    }


    //********************************************************************************************
    /// <summary>Returns the conversion factor used when converting from one mass unit to another.
    /// </summary>
    /// <param name="aiOldUnit">The original mass unit.</param>
    /// <param name="aiNewUnit">The new mass unit.</param>
    /// <returns>The scale factor needed to convert from one unit to another.</returns>
    //********************************************************************************************
    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // The cast keeps the -1 fallback unchanged.
      return (float)CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);
    }
  }
}
