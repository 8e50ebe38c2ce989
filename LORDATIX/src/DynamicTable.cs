/*
 * Keeps strings under positive integer keys in sorted key order, giving each distinct string a
 * single key and filling the lowest free key first.
 */
using System.Collections.Generic;

namespace LORDATIX
{
	public sealed class DynamicTable : SortedList<int, string>
	{
		#region Data Members

		public int ID { get; }

		#endregion

		#region Constructor

		public DynamicTable(int aiID)
		{
			this.ID = aiID;
		}

		#endregion

		#region Functions

		public int Add(string asText)
		{
			// Text that is already present keeps its existing key, so adding a duplicate changes
			// nothing.
			int result = this.KeyOf(asText);
			if (result == -1)
			{
				// Scans upward from 1 for the first unused key; with keys 1, 2 and 4 in use, new
				// text gets 3.
				result = 1;
				while (result <= int.MaxValue)
				{
					if (!this.ContainsKey(result))
					{
						base.Add(result, asText);
						return result;
					}
					result++;
				}

				return -1;

			}

			return result;
		}

		public void Remove(string asValue)
		{
			int result = this.IndexOfValue(asValue);
			if (result != -1)
			{
				this.RemoveAt(result);
			}
		}

		public int KeyOf(string asValue)
		{
			int index = this.IndexOfValue(asValue);
			return index == -1 ? index : this.Keys[index];
		}

		#endregion
	}
}
