/*
 * Builds a profile segment from a fixed array of rows and a display color, and derives everything
 * else in the constructor: the distance range over all rows, a latitude/longitude bounding box,
 * and the first and last known GPS positions in row order. FindSpotAt then maps a geographic
 * coordinate to the nearest thermal spot. It takes the distance between the first and last spot of
 * the first row where both are located, and uses 60% of that span as a search radius around the
 * coordinate. No member changes this state after construction.
 */
using System;
using System.Linq;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    using System.Device.Location;
    using System.Drawing;

    /// <summary>
    /// Ein ProfileSegment enthält die ProfileRows, die zur Generierung
    /// eines TemperaturProfils in einem BildCanvas verwendet werden.
    /// </summary>
    public class ProfileSegment
    {
        /// <summary>
        /// die RowData im Segment
        /// </summary>
        private ProfileRow[] profileRows;

        /// <summary>
        /// Bounding box of all Row GPS locations
        /// </summary>
        private GeoFence boundingArea;

        /// <summary>
        /// der MinDistanceValue aller profileRows
        /// </summary>
        private double minDistance;

        /// <summary>
        /// der MaxDistanceValue aller profileRows
        /// </summary>
        private double maxDistance;

        /// <summary>
        /// die Rows im Segment
        /// </summary>
        public ProfileRow[] ProfileRows
        {
            get { return this.profileRows; }
        }

        /// <summary>
        /// Bounding box of all Row GPS locations
        /// </summary>
        public GeoFence BoundingArea
        {
            get { return boundingArea; }
        }

        /// <summary>
        /// der minimum Distance Wert des Segments
        /// </summary>
        public double MinDistance
        {
            get { return this.minDistance; }
        }

        /// <summary>
        /// der maximum Distance Wert des Segments
        /// </summary>
        public double MaxDistance
        {
            get { return this.maxDistance; }
        }

        /// <summary>
        /// die Segmentfarbe
        /// </summary>
        private Color color = Color.Red;
        public Color Color
        {
            get { return this.color; }
        }

        private GeoCoordinate firstValidLocation = GeoCoordinate.Unknown;
        public GeoCoordinate FirstValidLocation
        {
            get{return this.firstValidLocation;}
        }

        private GeoCoordinate lastValidLocation = GeoCoordinate.Unknown;
        public GeoCoordinate LastValidLocation
        {
            get { return this.lastValidLocation; }
        }

        /// <summary>
        /// One pass over the rows. Every row counts toward the distance range, but only rows with a
        /// known location count toward the bounding box and the first/last locations. With an empty
        /// array, minDistance stays double.MaxValue, maxDistance stays double.MinValue and both
        /// locations stay Unknown.
        /// </summary>
        public ProfileSegment(ProfileRow[] rows, Color color)
        {
            this.profileRows = rows;
            this.color = color;

            // The minimums start at MaxValue and the maximums at MinValue, so the first located
            // row replaces all four values.
            double minLat = double.MaxValue;
            double maxLat = double.MinValue;
            double minLong = double.MaxValue;
            double maxLong = double.MinValue;

            this.minDistance = double.MaxValue;
            this.maxDistance = double.MinValue;

            foreach (ProfileRow row in rows)
            {
                this.minDistance = Math.Min(this.minDistance, row.Distance);
                this.maxDistance = Math.Max(this.maxDistance, row.Distance);

                if (row.Location != GeoCoordinate.Unknown)
                {
                    minLat = Math.Min(minLat, row.Location.Latitude);
                    maxLat = Math.Max(maxLat, row.Location.Latitude);
                    minLong = Math.Min(minLong, row.Location.Longitude);
                    maxLong = Math.Max(maxLong, row.Location.Longitude);

                    // Only the first located row sets firstValidLocation. lastValidLocation is
                    // overwritten by every located row, so it ends on the last one.
                    if (firstValidLocation == GeoCoordinate.Unknown)
                    {
                        firstValidLocation = row.Location;
                    }
                    lastValidLocation = row.Location;
                }
            }

            // A box is built only when both ranges have positive extent. No located rows, a single
            // located row, or rows that all share one latitude (or one longitude) leave
            // BoundingArea null.
            if(maxLat > minLat && maxLong > minLong){
                boundingArea = new GeoFence(minLat, minLong, maxLat, maxLong);
            }
            else{
                boundingArea = null;
            }
            
        }

        /// <summary>
        /// Returns null when there are no rows, when no row gives a usable scale, or when no
        /// located spot lies in a row near the coordinate. Otherwise it returns the closest spot
        /// together with the row that holds it.
        /// </summary>
        public Tuple<ProfileRow,ThermalSpot> FindSpotAt(GeoCoordinate coordinate){
            if(profileRows.Length == 0){
                return null;
            }

            //Suche nach der ersten Row in ProfileRows die erstes und letztes Spot GPS-Informationnen enthält
            double minSpotDistance =0;
            // The scale comes from the first row whose first and last spots both have known
            // locations. Later rows are not looked at for this value.
            foreach (ProfileRow row in profileRows){
                if(row.Spots.First().Location != GeoCoordinate.Unknown
                    && row.Spots.Last().Location != GeoCoordinate.Unknown){
                    minSpotDistance = row.Spots.First().Location.GetDistanceTo(row.Spots.Last().Location);
                    break;
                }
            }

            // The scale stays 0 when no row qualifies, or when the first and last spots coincide.
            // The search is skipped in both cases.
            if (minSpotDistance == 0)
            {
                return null;
            }

            ThermalSpot closestSpot = null;
            ProfileRow closestRow = null;
            double closestSpot_distance = Double.MaxValue;
            foreach (ProfileRow row in profileRows){
                // GeoCoordinate.GetDistanceTo returns meters. For example, a 10 m spot span means
                // only rows whose own location is less than 6 m from the coordinate are searched.
                if (row.Location != GeoCoordinate.Unknown
                    && row.Location.GetDistanceTo(coordinate) < minSpotDistance*0.6){
                    foreach(ThermalSpot spot in row.Spots){
                        if (spot.Location != GeoCoordinate.Unknown)
                        {
                            double spotDistance = spot.Location.GetDistanceTo(coordinate);
                            // The comparison is strict, so on equal distances the spot found first
                            // (earlier row, earlier spot) is kept.
                            if (spotDistance < closestSpot_distance)
                            {
                                closestSpot_distance = spotDistance;
                                closestRow = row;
                                closestSpot = spot;
                            }
                        }
                    }
                }
            }

            if(closestRow == null || closestSpot == null){
                return null;
            }
            else{
                return new Tuple<ProfileRow,ThermalSpot>(closestRow, closestSpot);
            }
        }
    }
}
