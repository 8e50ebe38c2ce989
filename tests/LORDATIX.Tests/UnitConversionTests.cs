/*
 * Exercises unit conversion in both directions, in two forms: arrays converted in place and
 * scalars written through a ref output. It also covers pairs with no direct table entry, offset
 * temperature conversion, and a cross-category pair that reports failure without touching the
 * output.
 */
using LORDATIX.Units;
using Xunit;

namespace LORDATIX.Tests
{
	public class UnitConversionTests
	{
		[Fact]
		public void DistanceConvertsToOtherUnitAndBack()
		{
			double[] laValues = { 1.0, 100.0 };
			// The array is changed in place, so 100 ft becomes 100 × 0.3048 = 30.48 m.
			Assert.True(UnitConversion.ConvertArray(laValues, eUnit.Feet, eUnit.Meters));
			Assert.Equal(30.48, laValues[1], 9);
			// Converting the same array back restores the first element to 1.0.
			Assert.True(UnitConversion.ConvertArray(laValues, eUnit.Meters, eUnit.Feet));
			Assert.Equal(1.0, laValues[0], 9);
			Assert.Equal("ft", UnitConversion.Units[eUnit.Length_ft].ToString(UnitFormat.Symbol));
		}

		[Fact]
		public void PairsMissingFromTheFactorTablesAreReachedByReverseOrThirdUnit()
		{
			// PSDElevation lists only metric -> English; Slope has no InchesPerMile -> mm/km factor.
			float lfOut = 0f;
			// A square foot times a foot is a cubic foot, and 1 m³ ≈ 35.3147 ft³, so this value
			// converts to 1.
			Assert.True(UnitConversion.ConvertScalar(35.31466672148858f, ref lfOut, eUnit.SQFeetFeetPerCycle, eUnit.SQMeterMeterPerCycle));
			Assert.Equal(1.0f, lfOut, 5);
			double lfSlope = 0.0;
			// 63.36 in is 1.609344 m, and a mile is 1.609344 km, so 1 m/km, or 1000 mm/km.
			Assert.True(UnitConversion.ConvertScalar(63.36, ref lfSlope, eUnit.InchesPerMile, eUnit.MillimetersPerKilometer));
			Assert.Equal(1000.0, lfSlope, 6);
		}

		[Fact]
		public void TemperatureUsesOffsetAndOtherCategoriesDoNotConvert()
		{
			double lfOut = -1.0;
			Assert.True(UnitConversion.ConvertScalar(100.0, ref lfOut, eUnit.Celsius, eUnit.Fahrenheit));
			Assert.Equal(212.0, lfOut, 9);
			// Delta units scale without the 32 offset: 10 × 1.8 = 18.
			Assert.True(UnitConversion.ConvertScalar(10.0, ref lfOut, eUnit.CelsiusDelta, eUnit.FahrenheitDelta));
			Assert.Equal(18.0, lfOut, 9);
			lfOut = -1.0;
			Assert.False(UnitConversion.ConvertScalar(5.0, ref lfOut, eUnit.Meters, eUnit.Celsius));
			// A failed conversion leaves the ref output at its earlier value.
			Assert.Equal(-1.0, lfOut);
		}
	}
}
