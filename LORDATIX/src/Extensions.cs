/*
 * Small extension helpers for string checks, floating-point validity, colour packing, and filling
 * or gathering array elements by index.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using LORDATIX;

namespace LORDATIX
{
	public static class Extensions
	{
		public static bool IsNotEmpty(this string asText)
		{
			if (string.IsNullOrEmpty(asText))
				return false;

			return asText.Length != 0;
		}

		public static bool IsValid(this double afValue)
		{
			return !double.IsInfinity(afValue) && !double.IsNaN(afValue);
		}

		public static bool IsValid(this float afValue)
		{
			return !float.IsInfinity(afValue) && !float.IsNaN(afValue);
		}

		public static int ToABGR(this Color aoValue)
		{
			// Puts alpha in the top byte and red in the lowest, the reverse channel order of
			// ToArgb. For example, opaque pure red becomes 0xFF0000FF.
			return (aoValue.A << 24) + (aoValue.B << 16) + (aoValue.G << 8) + aoValue.R;
		}

		public static string SubstringByIndexes(this string asValue, int aiStartIndex, int aiStopIndex)
		{
			// Both indexes are inclusive: ("abcdef", 1, 3) gives "bcd".
			return asValue.Substring(aiStartIndex, aiStopIndex - aiStartIndex + 1);
		}

		public static bool None<T>(this IEnumerable<T> source)
		{
			return !source.Any();
		}

		public static bool None<T>(this IEnumerable<T> source, Func<T, bool> predicate)
		{
			return !source.Any(predicate);
		}

		public static void SetAllValues<T>(this T[] aoArray, T aoValue)
		{
			for (int i = 0; i < aoArray.Length; i++)
			{
				aoArray[i] = aoValue;
			}
		}

		public static void SetAllValues<T>(this T[] aoArray, T aoValue, int aiStartIndex, int aiStopIndex)
		{
			// The stop index is inclusive, so a start of 2 and a stop of 4 set three elements.
			for (int i = aiStartIndex; i <= aiStopIndex; i++)
			{
				aoArray[i] = aoValue;
			}
		}

		public static T[] GetValues<T>(this T[] aoArray, int[] aoIndexes)
		{
			T[] result = new T[aoIndexes.Length];
			for (int i = 0; i < aoIndexes.Length; i++)
			{
				result[i] = aoArray[aoIndexes[i]];
			}
			return result;
		}

		public static T[] GetValues<T>(this T[] aoArray, ArraySegment<int> aoIndexesSegment)
		{
			int i = 0;
			T[] result = new T[aoIndexesSegment.Count];
			// Enumerating the segment yields only its Count items starting at its Offset, so other
			// entries of the underlying index array are not used.
			foreach (int index in aoIndexesSegment)
			{
				result[i] = aoArray[index];
				i++;
			}
			return result;
		}
	}
}
