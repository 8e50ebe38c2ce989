/*
 * Supplies the multiplier that turns an angle in radians into degrees or back, with the float
 * version rounded from the double one.
 */
using System;

namespace LORDATIX.Units.Categories
{
  /// <summary>This class represents an Plane in English or Metric units.</summary>
  public sealed class PlaneAngle : UnitCategory
  {
    /// <summary>
    /// Equals 180/π, so 1.5 radians × 57.2958 ≈ 85.94 degrees.
    /// </summary>
    private const Double RadianToDegree = 57.29577951308232;
    /// <summary>
    /// Equals π/180, the reciprocal of the radian-to-degree factor above.
    /// </summary>
    private const Double DegreeToRadian = 0.0174532925199433;

    //********************************************************************************************
    /// <summary>Default constructor.</summary>
    //********************************************************************************************
    internal PlaneAngle() : base(eUnitCategory.PlaneAngle, "Plane Angle") {}


    protected override double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      if ((aiOldUnit == eUnit.PlaneAngleRadians) && (aiNewUnit == eUnit.PlaneAngleDegrees)) { return RadianToDegree; }

      else if ((aiOldUnit == eUnit.PlaneAngleDegrees) && (aiNewUnit == eUnit.PlaneAngleRadians)) { return DegreeToRadian; }

      // Any other pair of units, including a unit paired with itself, yields zero.
      return 0.0F;
    }

    protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit)
    {
      // Convert.ToSingle rounds the double factor to the nearest float.
      return System.Convert.ToSingle(CalculateScaleFactorDouble(aiOldUnit, aiNewUnit));
    }
  }
}
