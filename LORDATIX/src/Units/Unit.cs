using System;

namespace LORDATIX.Units
{
	/// <summary>One unit of measure: its ID, category, unit system, display precision and names.</summary>
	public sealed class Unit
	{
		internal Unit(eUnit aiID, UnitCategory aoCategory, bool abMetric, int aiDecimalDigits, string asSymbol, string asLongName, eUnit aiScaleAs)
		{
			this.ID = aiID;
			this.Category = aoCategory;
			this.Metric = abMetric;
			this.DecimalDigits = aiDecimalDigits;
			this.Symbol = asSymbol;
			this.LongName = asLongName;
			this.ScaleAs = aiScaleAs;
		}

		public eUnit ID { get; }

		/// <summary>The category it converts within; null when it converts to nothing else.</summary>
		public UnitCategory Category { get; }

		/// <summary>True for SI/metric units (and for units used the same way in both systems).</summary>
		public bool Metric { get; }

		/// <summary>Decimal digits values in this unit are shown with.</summary>
		public int DecimalDigits { get; }

		public string Symbol { get; }

		public string LongName { get; }

		/// <summary>The unit whose size this one has, for units that differ only in how they are shown.</summary>
		internal eUnit ScaleAs { get; }

		public string ToString(UnitFormat aiFormat)
		{
			switch (aiFormat)
			{
				case UnitFormat.Full: return this.LongName;
				case UnitFormat.SymbolInParentheses: return this.Symbol.Length == 0 ? string.Empty : " (" + this.Symbol + ")";
				case UnitFormat.SpaceAndUnit: return this.Symbol.Length == 0 ? string.Empty : " " + this.Symbol;
				default: return this.Symbol;
			}
		}

		public override string ToString() => this.Symbol;

		/// <summary>The unit named by a symbol, long name or enum name (case-insensitive); None when unknown.</summary>
		public static eUnit FromString(string asText)
		{
			if (string.IsNullOrWhiteSpace(asText)) return eUnit.None;
			string lsText = asText.Trim();
			foreach (Unit loUnit in UnitConversion.Units)
			{
				if (loUnit.ID != eUnit.None &&
				    (string.Equals(loUnit.Symbol, lsText, StringComparison.OrdinalIgnoreCase) ||
				     string.Equals(loUnit.LongName, lsText, StringComparison.OrdinalIgnoreCase)))
					return loUnit.ID;
			}
			switch (lsText.ToLowerInvariant())
			{
				case "meter": case "metre": case "metres": return eUnit.Meters;
				case "foot": case "ft_i": case "intft": case "international foot": return eUnit.Feet;
				case "us foot": case "usft": case "us_ft": case "ft_us": case "survey foot": case "us survey foot": return eUnit.USFeet;
				case "inch": case "in_i": return eUnit.Inches;
				case "millimeter": case "millimetre": case "millimetres": return eUnit.Millimeters;
				case "centimeter": case "centimetre": case "centimetres": return eUnit.Centimeters;
				case "kilometer": case "kilometre": case "kilometres": return eUnit.Kilometers;
				case "mile": case "mi_i": return eUnit.Miles;
				case "c": case "degc": case "cel": case "°c": return eUnit.Celsius;
				case "f": case "degf": case "°f": return eUnit.Fahrenheit;
				case "kmh": case "km/hr": case "kph": return eUnit.KilometerPerHour;
				case "mi_i/hr": case "mi/h": return eUnit.MilePerHour;
				case "s": case "sec": return eUnit.Second;
			}
			return Enum.TryParse(lsText, true, out eUnit liUnit) && Enum.IsDefined(typeof(eUnit), liUnit) ? liUnit : eUnit.None;
		}
	}
}
