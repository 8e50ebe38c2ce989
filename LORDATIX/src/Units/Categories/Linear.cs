/*
 * Supplies two kinds of category. Linear keeps each unit's size in one shared base unit and
 * answers a factor as old size over new size. Temperature lists only the Celsius-Fahrenheit factor
 * and overrides Convert so the 32-degree offset is applied too. Both answer 0 for the same unit or
 * an unknown pair, which UnitCategory reads as an unlisted pair.
 */
using System;
using System.Collections.Generic;

namespace LORDATIX.Units.Categories
{
	/// <summary>A category given by each unit's size in a base unit (area, velocity, time, ...).</summary>
	internal sealed class Linear : UnitCategory
	{
		private readonly Dictionary<eUnit, double> moSizes = new Dictionary<eUnit, double>();

		internal Linear(eUnitCategory aiID, string asName, params object[] aoUnitSizePairs) : base(aiID, asName)
		{
			// The arguments alternate unit and size, for example Area gets SquareMeter, 1.0,
			// SquareFeet, 0.09290304; a unit given twice keeps its later size.
			for (int i = 0; i < aoUnitSizePairs.Length; i += 2)
			{
				this.moSizes[(eUnit)aoUnitSizePairs[i]] = System.Convert.ToDouble(aoUnitSizePairs[i + 1]);
			}
		}

		protected override double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
		{
			if (aiOldUnit == aiNewUnit || !this.moSizes.TryGetValue(aiOldUnit, out double lfOld) || !this.moSizes.TryGetValue(aiNewUnit, out double lfNew)) return 0.0;
			// SquareFeet to SquareMeter gives 0.09290304 / 1.0 = 0.09290304, so 10 ft² becomes
			// about 0.929 m².
			return lfOld / lfNew;
		}

		protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit) => (float)this.CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);
	}

	/// <summary>Celsius and Fahrenheit: a scale factor and an offset (F = C × 1.8 + 32).</summary>
	internal sealed class Temperature : UnitCategory
	{
		internal Temperature() : base(eUnitCategory.Temperature, "Temperature") { }

		protected override double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit)
		{
			if (aiOldUnit == eUnit.Celsius && aiNewUnit == eUnit.Fahrenheit) return 1.8;
			if (aiOldUnit == eUnit.Fahrenheit && aiNewUnit == eUnit.Celsius) return 1.0 / 1.8;
			return 0.0;
		}

		protected override float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit) => (float)this.CalculateScaleFactorDouble(aiOldUnit, aiNewUnit);

		internal override bool Convert(double[] aoValues, int aiStart, int aiCount, eUnit aiOld, eUnit aiNew)
		{
			if (aiOld == aiNew) return true;
			bool lbToF = aiOld == eUnit.Celsius && aiNew == eUnit.Fahrenheit;
			if (!lbToF && !(aiOld == eUnit.Fahrenheit && aiNew == eUnit.Celsius)) return false;
			// 100 °C becomes 100 × 1.8 + 32 = 212 °F, and 212 °F becomes (212 − 32) / 1.8 = 100
			// °C; pairs other than these two return False and leave the values as they were.
			for (int i = aiStart; i < aiStart + aiCount; i++) aoValues[i] = lbToF ? aoValues[i] * 1.8 + 32.0 : (aoValues[i] - 32.0) / 1.8;
			return true;
		}

		internal override bool Convert(float[] aoValues, int aiStart, int aiCount, eUnit aiOld, eUnit aiNew)
		{
			if (aiOld == aiNew) return true;
			bool lbToF = aiOld == eUnit.Celsius && aiNew == eUnit.Fahrenheit;
			if (!lbToF && !(aiOld == eUnit.Fahrenheit && aiNew == eUnit.Celsius)) return false;
			for (int i = aiStart; i < aiStart + aiCount; i++) aoValues[i] = (float)(lbToF ? aoValues[i] * 1.8 + 32.0 : (aoValues[i] - 32.0) / 1.8);
			return true;
		}
	}
}
