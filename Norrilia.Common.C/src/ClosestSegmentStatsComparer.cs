/*
 * Orders ClosestSegmentStats by segment start index, then by how far along the segment the
 * intersection lies, for use in sorting.
 */
using System.Collections.Generic;
using LORDATIX.Geometry;

namespace Norrilia.Common
{
    public class ClosestSegmentStatsComparer : IComparer<ClosestSegmentStats>
    {
        #region IComparer<ClosestSegmentStats> Members

        public int Compare(ClosestSegmentStats x, ClosestSegmentStats y)
        {
            if (x.StartIndex == y.StartIndex)
            {
                double d = x.IntersectionDistanceFromStart - y.IntersectionDistanceFromStart;

                // The sign of the double difference is used instead of casting it to int, so a gap
                // of 0.3 still orders the two instead of truncating to 0.
                if (d < 0)
                    return -1;
                else if (d > 0)
                    return 1;
                else
                    return 0;
            }
            else
            {
                // Negative when x starts on an earlier segment: start indexes 3 and 5 give -2, so
                // x sorts first.
                return x.StartIndex - y.StartIndex;
            }
        }

        #endregion
    }

}
