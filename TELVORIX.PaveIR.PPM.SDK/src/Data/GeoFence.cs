using System;
using System.Device.Location;
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Summary description for GeoFence.
	/// </summary>
	public class GeoFence
	{
		double minLatitude,maxLatitude,minLongitude,maxLongitude, width, height;
		GeoCoordinate center;

		/// <summary>
		/// The min latitude in °
		/// </summary>
		public double MinLatitude
		{
			get
			{
				return minLatitude;
			}
		}

		/// <summary>
		/// The max latitude in °
		/// </summary>
		public double MaxLatitude
		{
			get
			{
				return maxLatitude;
			}
		}

		/// <summary>
		/// The min longitude in °
		/// </summary>
		public double MinLongitude
		{
			get
			{
				return minLongitude;
			}
		}

		/// <summary>
		/// The max longitude in °
		/// </summary>
		public double MaxLongitude
		{
			get
			{
				return maxLongitude;
			}
		}


		/// <summary>
		/// The longitude width in °
		/// </summary>
		public double LongitudeWidth
		{
			get
			{
				return width;
			}
		}


		/// <summary>
		/// The latitude height in °
		/// </summary>
		public double LatitudeHeight
		{
			get
			{
				return height;
			}
		}

		/// <summary>
		/// A coordinate lying in the center of this geofence.
		/// </summary>
		public GeoCoordinate Center
		{
			get
			{
				return center;
			}
		}


		/// <summary>
		/// Creates a new instance of the <see cref="GeoFence"/> class.
		/// </summary>
		/// <param name="minLat">The minimum latitude.</param>
		/// <param name="minLong">The minimum longitude.</param>
		/// <param name="maxLat">The maximum latitude.</param>
		/// <param name="maxLong">The maximum longitude.</param>
		public GeoFence(double minLat, double minLong, double maxLat, double maxLong)
		{
			// Each bound is only range-checked. minLat <= maxLat and minLong <= maxLong are not
			// enforced, so width or height can be negative.
			if (double.IsNaN(minLat) || Math.Abs(minLat) > 90)
				throw new ArgumentOutOfRangeException("Min Latitude must be between -90 and 90 but is " + minLat);

			if (double.IsNaN(maxLat) || Math.Abs(maxLat) > 90)
				throw new ArgumentOutOfRangeException("Max Latitude must be between -90 and 90 but is " + maxLat);

			if (double.IsNaN(minLong) || Math.Abs(minLong) > 180)
				throw new ArgumentOutOfRangeException("Min Longitude must be between -180 and 180 but is " + minLong);

			if (double.IsNaN(maxLong) || Math.Abs(maxLong) > 180)
				throw new ArgumentOutOfRangeException("Max Longitude must be between -180 and 180 but is " + maxLong);

			minLatitude = minLat;
			minLongitude = minLong;
			maxLatitude = maxLat;
			maxLongitude = maxLong;
			width = maxLong - minLong;
			height = maxLat - minLat;
			// The center is the plain mean of the bounds. For example, latitudes 48 and 49 give
			// 48.5. There is no wrap-around at ±180°: longitudes -179 and 179 give a width of 358
			// and a center longitude of 0.
			center = new GeoCoordinate((minLat + maxLat) / 2, (minLong + maxLong) / 2);
		}

		/// <summary>
		/// Creates a GeoFence from the specified profile segments or 
		/// null if there are no satellite positions in the segments.
		/// </summary>
		/// <param name="segments">The segments to check</param>
		/// <returns>A <see cref="GeoFence"/> for the segments or null.</returns>
		public static GeoFence FromSegments(IList<ProfileSegment> segments)
		{
			// These extreme starting values make the first non-null bounding area replace them
			// entirely.
			double minLat = double.MaxValue;
			double maxLat = double.MinValue;
			double minLong = double.MaxValue;
			double maxLong = double.MinValue;

			// A null list throws here. Segments without a bounding area are skipped.
			foreach (ProfileSegment seg in segments)
			{
				if (seg.BoundingArea != null)
				{
					minLat = Math.Min(minLat, seg.BoundingArea.MinLatitude);
					minLong = Math.Min(minLong, seg.BoundingArea.MinLongitude);
					maxLat = Math.Max(maxLat, seg.BoundingArea.MaxLatitude);
					maxLong = Math.Max(maxLong, seg.BoundingArea.MaxLongitude);
				}
			}

			// The comparisons are strict, so an empty result and a zero-area result (all positions
			// on one latitude or one longitude) both return null.
			if (maxLat > minLat && maxLong > minLong)
			{
				return new GeoFence(minLat, minLong, maxLat, maxLong);
			}
			else
			{
				return null;
			}
		}
	}

}
