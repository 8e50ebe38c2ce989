/*
 * Gives LORDATIX code one class named Math for numeric work. PI, E and the Abs through Atan2
 * overloads return exactly what System.Math returns for the same arguments, including its
 * exceptions and its NaN and infinity results. IsNumeric and Average are the only members with
 * logic of their own.
 */
using System;
using System.Globalization;

namespace LORDATIX
{
	/// <summary>
	/// Numeric helpers. Code inside the LORDATIX namespaces, and files that import it, reach this class
	/// under the name Math, so it also hands on the System.Math members those files call.
	/// </summary>
	public static class Math
	{
		public const double PI = System.Math.PI;
		public const double E = System.Math.E;

		/// <summary>True when the text parses as a number in the given culture.</summary>
		public static bool IsNumeric(string asText, CultureInfo aoCulture)
		{
			// NumberStyles.Float allows surrounding white space, a leading sign, a decimal point
			// and an exponent, and AllowThousands adds the culture's group separator, so "1,234.5"
			// is numeric in en-US and "1.234,5" in de-DE; null, empty or blank text returns False
			// before any parse, and the parsed value is discarded.
			return !string.IsNullOrWhiteSpace(asText) && double.TryParse(asText, NumberStyles.Float | NumberStyles.AllowThousands, aoCulture, out _);
		}

		/// <summary>
		/// Average(3, 4) returns 3.5; the sum is taken in double, so integer arguments are widened
		/// first.
		/// </summary>
		public static double Average(double a, double b) => (a + b) / 2.0;

		/// <summary>
		/// As in System.Math, Abs of the smallest int, long or short value throws
		/// OverflowException, since its positive counterpart does not fit the type.
		/// </summary>
		public static int Abs(int a) => System.Math.Abs(a);
		public static long Abs(long a) => System.Math.Abs(a);
		public static short Abs(short a) => System.Math.Abs(a);
		public static float Abs(float a) => System.Math.Abs(a);
		public static double Abs(double a) => System.Math.Abs(a);
		public static decimal Abs(decimal a) => System.Math.Abs(a);
		public static int Min(int a, int b) => System.Math.Min(a, b);
		public static long Min(long a, long b) => System.Math.Min(a, b);
		public static float Min(float a, float b) => System.Math.Min(a, b);
		public static double Min(double a, double b) => System.Math.Min(a, b);
		public static decimal Min(decimal a, decimal b) => System.Math.Min(a, b);
		public static int Max(int a, int b) => System.Math.Max(a, b);
		public static long Max(long a, long b) => System.Math.Max(a, b);
		public static float Max(float a, float b) => System.Math.Max(a, b);
		public static double Max(double a, double b) => System.Math.Max(a, b);
		public static decimal Max(decimal a, decimal b) => System.Math.Max(a, b);
		public static double Floor(double a) => System.Math.Floor(a);
		public static decimal Floor(decimal a) => System.Math.Floor(a);
		public static double Ceiling(double a) => System.Math.Ceiling(a);
		public static decimal Ceiling(decimal a) => System.Math.Ceiling(a);
		/// <summary>
		/// Without a mode, midpoints round to the even neighbour: Round(2.5) gives 2 and Round(3.5)
		/// gives 4; pass MidpointRounding.AwayFromZero to get 3 for 2.5.
		/// </summary>
		public static double Round(double a) => System.Math.Round(a);
		public static double Round(double a, int digits) => System.Math.Round(a, digits);
		public static double Round(double a, MidpointRounding mode) => System.Math.Round(a, mode);
		public static double Round(double a, int digits, MidpointRounding mode) => System.Math.Round(a, digits, mode);
		public static decimal Round(decimal a) => System.Math.Round(a);
		public static decimal Round(decimal a, int digits) => System.Math.Round(a, digits);
		public static decimal Round(decimal a, int digits, MidpointRounding mode) => System.Math.Round(a, digits, mode);
		public static double Truncate(double a) => System.Math.Truncate(a);
		/// <summary>
		/// Returns -1, 0 or 1; a NaN argument throws ArithmeticException.
		/// </summary>
		public static int Sign(double a) => System.Math.Sign(a);
		public static double Sqrt(double a) => System.Math.Sqrt(a);
		public static double Pow(double a, double b) => System.Math.Pow(a, b);
		public static double Exp(double a) => System.Math.Exp(a);
		public static double Log(double a) => System.Math.Log(a);
		public static double Log10(double a) => System.Math.Log10(a);
		public static double Sin(double a) => System.Math.Sin(a);
		public static double Cos(double a) => System.Math.Cos(a);
		public static double Tan(double a) => System.Math.Tan(a);
		public static double Asin(double a) => System.Math.Asin(a);
		public static double Acos(double a) => System.Math.Acos(a);
		public static double Atan(double a) => System.Math.Atan(a);
		public static double Atan2(double y, double x) => System.Math.Atan2(y, x);
	}
}
