using System;
using System.Collections;
using System.Collections.Generic;

namespace LORDATIX
{
	/// <summary>
	/// Implements <see cref="IComparer"/> and <see cref="IComparer{T}" /> 
	/// using a supplied <see cref="Comparison{T}"/>
	/// </summary>
	/// <typeparam name="T">The type to compare.</typeparam>
	public class ComparisonComparer<T> : IComparer<T>, IComparer
	{
		/// <summary>
		/// Not null-checked here; a null delegate throws only when a comparison is made.
		/// </summary>
		private readonly Comparison<T> _comparison;

		/// <summary>Initializes a new comparer.</summary>
		/// <param name="comparison">The comparison delegate to use in comparing values.</param>
		public ComparisonComparer(Comparison<T> comparison)
		{
			_comparison = comparison;
		}

		/// <summary>Compares two objects.</summary>
		/// <param name="x">The first object.</param>
		/// <param name="y">The second object.</param>
		/// <returns>0 if the values are equal, otherwise -1 or +1.</returns>
		public int Compare(T x, T y)
		{
			return _comparison(x, y);
		}

		/// <summary>Compares two objects.</summary>
		/// <param name="x">The first object.</param>
		/// <param name="y">The second object.</param>
		/// <returns>0 if the values are equal, otherwise -1 or +1.</returns>
		public int Compare(object x, object y)
		{
			// The non-generic path casts both objects, so an argument of another type throws
			// InvalidCastException. A null argument with a value type T throws
			// NullReferenceException.
			return _comparison((T)x, (T)y);
		}
	}
}
