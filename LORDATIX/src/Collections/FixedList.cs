using System;
using System.Collections;
using System.Collections.Generic;

namespace LORDATIX.Collections
{
	/// <summary>
	/// A list over an array of fixed capacity: Resize sets the capacity, Add appends within it (and
	/// grows it only when AutoExpand is set), UnsafeAdd appends without any check.
	/// </summary>
	public class FixedList<T> : IList<T>, IReadOnlyList<T>
	{
		private T[] mArray;
		private int mCount;

		public FixedList() : this(0) { }

		public FixedList(int aiCapacity)
		{
			this.mArray = aiCapacity == 0 ? Array.Empty<T>() : new T[aiCapacity];
		}

		/// <summary>Uses the array itself as storage; with abIsFull all its elements count, otherwise none.</summary>
		public FixedList(T[] aoArray, bool abIsFull)
		{
			this.mArray = aoArray ?? throw new ArgumentNullException(nameof(aoArray));
			this.mCount = abIsFull ? aoArray.Length : 0;
		}

		/// <summary>A copy of the values.</summary>
		public FixedList(IEnumerable<T> aoValues)
		{
			this.mArray = Array.Empty<T>();
			this.AddRange(aoValues);
		}

		public FixedList(ArraySegment<T> aoValues) : this(aoValues.Count)
		{
			Array.Copy(aoValues.Array, aoValues.Offset, this.mArray, 0, aoValues.Count);
			this.mCount = aoValues.Count;
		}

		/// <summary>Lets Add grow the capacity when the list is full.</summary>
		public bool AutoExpand { get; set; }

		public int Count => this.mCount;

		public int Capacity => this.mArray.Length;

		/// <summary>The storage array (its length is the capacity, not the count).</summary>
		public T[] SourceArray => this.mArray;

		public bool IsReadOnly => false;

		public T this[int aiIndex]
		{
			get
			{
				if ((uint)aiIndex >= (uint)this.mCount) throw new ArgumentOutOfRangeException(nameof(aiIndex));
				return this.mArray[aiIndex];
			}
			set
			{
				if ((uint)aiIndex >= (uint)this.mCount) throw new ArgumentOutOfRangeException(nameof(aiIndex));
				this.mArray[aiIndex] = value;
			}
		}

		/// <summary>Sets the capacity; values beyond a smaller capacity are dropped.</summary>
		public void Resize(int aiCapacity)
		{
			if (aiCapacity == this.mArray.Length) return;
			Array.Resize(ref this.mArray, aiCapacity);
			if (this.mCount > aiCapacity) this.mCount = aiCapacity;
		}

		public void Add(T aoValue)
		{
			if (this.mCount == this.mArray.Length)
			{
				if (!this.AutoExpand) throw new InvalidOperationException("The list is full; resize it first.");
				this.Resize(System.Math.Max(4, this.mArray.Length * 2));
			}
			this.mArray[this.mCount++] = aoValue;
		}

		/// <summary>Appends without checking the capacity.</summary>
		public void UnsafeAdd(T aoValue) => this.mArray[this.mCount++] = aoValue;

		/// <summary>Appends the values, growing the capacity as needed.</summary>
		public void AddRange(IEnumerable<T> aoValues)
		{
			if (aoValues is ICollection<T> loCollection) this.EnsureCapacity(this.mCount + loCollection.Count);
			foreach (T loValue in aoValues)
			{
				if (this.mCount == this.mArray.Length) this.EnsureCapacity(this.mCount + 1);
				this.mArray[this.mCount++] = loValue;
			}
		}

		public void AddRange(ArraySegment<T> aoValues)
		{
			this.EnsureCapacity(this.mCount + aoValues.Count);
			Array.Copy(aoValues.Array, aoValues.Offset, this.mArray, this.mCount, aoValues.Count);
			this.mCount += aoValues.Count;
		}

		private void EnsureCapacity(int aiCapacity)
		{
			if (aiCapacity > this.mArray.Length) this.Resize(System.Math.Max(aiCapacity, this.mArray.Length * 2));
		}

		/// <summary>Keeps the first values only.</summary>
		public void Truncate(int aiCount)
		{
			if (aiCount < 0 || aiCount > this.mCount) throw new ArgumentOutOfRangeException(nameof(aiCount));
			this.mCount = aiCount;
		}

		public void Clear() => this.mCount = 0;

		public ArraySegment<T> AsSegment() => new ArraySegment<T>(this.mArray, 0, this.mCount);

		public T[] ToArray()
		{
			var laResult = new T[this.mCount];
			Array.Copy(this.mArray, laResult, this.mCount);
			return laResult;
		}

		public void Sort() => Array.Sort(this.mArray, 0, this.mCount);

		public int IndexOf(T aoValue) => Array.IndexOf(this.mArray, aoValue, 0, this.mCount);

		public bool Contains(T aoValue) => this.IndexOf(aoValue) >= 0;

		public void CopyTo(T[] aoTarget, int aiIndex) => Array.Copy(this.mArray, 0, aoTarget, aiIndex, this.mCount);

		public void Insert(int aiIndex, T aoValue)
		{
			if ((uint)aiIndex > (uint)this.mCount) throw new ArgumentOutOfRangeException(nameof(aiIndex));
			this.EnsureCapacity(this.mCount + 1);
			Array.Copy(this.mArray, aiIndex, this.mArray, aiIndex + 1, this.mCount - aiIndex);
			this.mArray[aiIndex] = aoValue;
			this.mCount++;
		}

		public void RemoveAt(int aiIndex)
		{
			if ((uint)aiIndex >= (uint)this.mCount) throw new ArgumentOutOfRangeException(nameof(aiIndex));
			this.mCount--;
			Array.Copy(this.mArray, aiIndex + 1, this.mArray, aiIndex, this.mCount - aiIndex);
		}

		public bool Remove(T aoValue)
		{
			int liIndex = this.IndexOf(aoValue);
			if (liIndex < 0) return false;
			this.RemoveAt(liIndex);
			return true;
		}

		public IEnumerator<T> GetEnumerator()
		{
			for (int i = 0; i < this.mCount; i++) yield return this.mArray[i];
		}

		IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
	}
}
