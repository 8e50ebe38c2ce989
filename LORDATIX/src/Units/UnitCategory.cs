using System;
using System.Collections.Generic;

namespace LORDATIX.Units
{
	/// <summary>
	/// A group of units that convert into each other by a scale factor. A category lists its factors
	/// per (old, new) pair, often in one direction only; a pair it lacks is found here from the reverse
	/// pair or through a third unit of the category.
	/// </summary>
	public abstract class UnitCategory
	{
		private readonly Dictionary<long, double> moFactors = new Dictionary<long, double>();

		protected UnitCategory(eUnitCategory aiID, string asName)
		{
			this.ID = aiID;
			this.Name = asName;
		}

		public eUnitCategory ID { get; }

		public string Name { get; }

		/// <summary>Units of this category (filled by UnitConversion).</summary>
		internal List<eUnit> Members { get; } = new List<eUnit>();

		protected abstract double CalculateScaleFactorDouble(eUnit aiOldUnit, eUnit aiNewUnit);

		protected abstract float CalculateScaleFactorSingle(eUnit aiOldUnit, eUnit aiNewUnit);

		/// <summary>A listed factor, or its reverse; 0 when neither direction is listed (categories return 0 or -1 then).</summary>
		private double DirectFactor(eUnit aiOld, eUnit aiNew)
		{
			double lfFactor = this.CalculateScaleFactorDouble(aiOld, aiNew);
			if (lfFactor > 0) return lfFactor;
			lfFactor = this.CalculateScaleFactorDouble(aiNew, aiOld);
			return lfFactor > 0 ? 1.0 / lfFactor : 0.0;
		}

		/// <summary>Scale factor from one unit to another of this category; False when no route exists.</summary>
		internal bool TryGetFactor(eUnit aiOld, eUnit aiNew, out double afFactor)
		{
			if (aiOld == aiNew) { afFactor = 1.0; return true; }
			long liKey = ((long)aiOld << 32) | (uint)aiNew;
			lock (this.moFactors)
			{
				if (!this.moFactors.TryGetValue(liKey, out afFactor))
				{
					afFactor = this.DirectFactor(aiOld, aiNew);
					for (int i = 0; afFactor <= 0 && i < this.Members.Count; i++)
					{
						double lfFirst = this.DirectFactor(aiOld, this.Members[i]);
						double lfSecond = lfFirst > 0 ? this.DirectFactor(this.Members[i], aiNew) : 0.0;
						afFactor = lfFirst * lfSecond;
					}
					this.moFactors[liKey] = afFactor;
				}
			}
			return afFactor > 0;
		}

		/// <summary>The single-precision factor: the category's own where it lists the pair.</summary>
		internal bool TryGetFactor(eUnit aiOld, eUnit aiNew, out float afFactor)
		{
			afFactor = aiOld == aiNew ? 1f : this.CalculateScaleFactorSingle(aiOld, aiNew);
			if (afFactor > 0) return true;
			bool lbOk = this.TryGetFactor(aiOld, aiNew, out double lfFactor);
			afFactor = (float)lfFactor;
			return lbOk;
		}

		/// <summary>Converts values in place (scale factor; temperature overrides for its offset).</summary>
		internal virtual bool Convert(double[] aoValues, int aiStart, int aiCount, eUnit aiOld, eUnit aiNew)
		{
			if (!this.TryGetFactor(aiOld, aiNew, out double lfFactor)) return false;
			for (int i = aiStart; i < aiStart + aiCount; i++) aoValues[i] *= lfFactor;
			return true;
		}

		internal virtual bool Convert(float[] aoValues, int aiStart, int aiCount, eUnit aiOld, eUnit aiNew)
		{
			if (!this.TryGetFactor(aiOld, aiNew, out float lfFactor)) return false;
			for (int i = aiStart; i < aiStart + aiCount; i++) aoValues[i] *= lfFactor;
			return true;
		}

		public override string ToString() => this.Name;
	}
}
