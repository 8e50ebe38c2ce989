/*
 * Pairs one sensor reading with its row and sensor index, and provides two comparers that order
 * such readings either by temperature or by row distance, then sensor index.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SerTypes;

namespace DraraRen.SDK.SegregationAnalysis
{
	public class SampleSpotTemperatureComparer : IComparer<ThermalSpot>
	{
		#region IComparer Members

		public int Compare(ThermalSpot x, ThermalSpot y)
		{
			// Sorting ascending puts the coldest reading first and the hottest last; both
			// arguments are dereferenced.
			if (x.Temperature < y.Temperature)
				return -1;
			else if (x.Temperature == y.Temperature)
				return 0;
			return 1;
		}
		#endregion
	}


	public class SampleSpotDistanceComparer : IComparer<ThermalSpot>
	{
		#region IComparer Members

		public int Compare(ThermalSpot x, ThermalSpot y)
		{
			// Row Distance is the primary key; equal distances fall back to sensor index.
			if (x.ThermalRow.Distance < y.ThermalRow.Distance)
				return -1;
			else if (x.ThermalRow.Distance > y.ThermalRow.Distance)
				return 1;
			else
			{
				if (x.Index < y.Index)
					return -1;
				else if (x.Index > y.Index)
					return 1;
				else
					return 1;
			}

		}
		#endregion
	}


	/// <summary>
	/// Index is the reading's position in the row's Spots array, and Temperature is the value taken
	/// from that position.
	/// </summary>
	public class ThermalSpot
	{
		private SerTypes.ThermalRow m_ThermalRow;
		private int m_Index;
		private short m_Temperature;

		public ThermalSpot(ThermalRow row, int index, short temperature)
		{
			m_ThermalRow = row;
			m_Index = index;
			m_Temperature = temperature;
		}

		#region public
		public int Index { get { return m_Index; } set { m_Index = value; } }
		public ThermalRow ThermalRow { get { return m_ThermalRow; } set { m_ThermalRow = value; } }
		public short Temperature { get { return m_Temperature; } set { m_Temperature = value; } }
		#endregion
	}
}
