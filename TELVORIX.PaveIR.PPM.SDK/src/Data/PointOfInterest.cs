/*
 * Pairs a geographic position with an optional profile row and thermal spot; when built from a
 * spot, the position is taken from that spot's Location, otherwise row and spot stay null.
 */
using System.Device.Location;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
  public class PointOfInterest
  {
    GeoCoordinate location;
    public GeoCoordinate Location { get { return location; } }
    ThermalSpot spot;
    public ThermalSpot Spot { get { return spot; } }
    ProfileRow row;
    public ProfileRow Row { get { return row; } }
    public PointOfInterest ( GeoCoordinate location )
    {
      this.location = location;
    }

    public PointOfInterest ( ProfileRow row, ThermalSpot spot )
    {
      this.row = row;
      this.spot = spot;
      this.location = spot.Location;
    }
  }

}
