/*
 * Treats two doubles as equal when they differ by no more than a tolerance, given once to the
 * instance or per call to the static form.
 */
using System;
using System.Collections.Generic;

namespace LORDATIX
{
	public sealed class DoubleComparer : IEqualityComparer<double>
	{
		private double Tolerance { get; }

		public DoubleComparer(double afTolerance)
		{
			this.Tolerance = afTolerance;
		}

		public bool Equals(double x, double y)
		{
			return Math.Abs(x - y) <= this.Tolerance;
		}

		public static bool Equals(double x, double y, double tolerance)
		{
			return Math.Abs(x - y) <= tolerance;
		}

		public int GetHashCode(double obj)
		{
			return obj.GetHashCode();
		}
	}
}
