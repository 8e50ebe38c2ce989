/*
 * Checks that a latitude/longitude point projects into the UTM zone chosen for it and back again.
 * The UTM system is picked from the coordinates, an array conversion produces easting and
 * northing, and a scalar conversion of that result recovers the latitude.
 */
using LORDATIX.GeoFramework;
using Xunit;

namespace LORDATIX.GeoFramework.Tests
{
	public class ProjectionTests
	{
		[Fact]
		public void LatLongConvertsToUtmThroughProjAndBack()
		{
			// 45°N on the central meridian of UTM zone 32 (9°E): E 500000, N 4982950.40 (WGS 84).
			SpatialReferenceSystem loUtm = KnownSpatialReferences.UtmZoneFromLatLong(45.0, 9.0);
			// In EPSG codes, 326 followed by the zone number denotes a WGS 84 UTM zone in the
			// northern hemisphere.
			Assert.Equal(32632, loUtm.WellKnownID);
			// X carries longitude and Y latitude, so the easting lands in X and the northing in Y.
			ArrayResult loResult = Projection.ArrayConversion(new[] { 9.0 }, new[] { 45.0 }, KnownSpatialReferences.GRS80, loUtm);
			Assert.Equal(eConversionResult.Success, loResult.Result);
			Assert.Equal(500000.0, loResult.X[0], 2);
			Assert.Equal(4982950.40, loResult.Y[0], 1);
			ScalarResult loBack = Projection.ScalarConversion(loResult.X[0], loResult.Y[0], loUtm, KnownSpatialReferences.GRS80);
			Assert.Equal(eConversionResult.Success, loBack.Result);
			Assert.Equal(45.0, loBack.Y, 7);
		}
	}
}
