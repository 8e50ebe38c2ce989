/*
 * Declares the enumerations for coordinate systems, hemispheres and conversion outcomes; several
 * members are aliases that share another member's value, so they compare equal and convert to the
 * same integer.
 */
namespace LORDATIX.GeoFramework
{
  public enum eCoordinateSystem
  {
    Undefined = 0,
    UTM = 1,
    StatePlane = 2,
    GPS = 3,
    MinnesotaCounties = 4,
    WebUTM = 5,
    OregonCRS = 6,
    Australia = 7,
    NewZealand = 8,
    // Further names the callers use: spellings of the members above, and two more systems.
    Unknown = Undefined,
    Geographic = GPS,
    Minnesota = MinnesotaCounties,
    MN = MinnesotaCounties,
    Easting_Northing = 9,
    Custom = 10
  }

  public enum eHemisphere
  {
    Undefined = 0,
    North = 1,
    South = 2,
    Northern = North,
    eHSNorthern = North,
    Southern = South,
    eHSSouthern = South
  }

  public enum eConversionResult
  {
    /// <summary>
    /// Failed is zero, so a default-initialised result reads as Failed until a conversion sets it.
    /// </summary>
    Failed = 0,
    Success = 1,
    Successful = Success,
    Suceeded = Success,
    OK = Success,
    NoError = Success
  }
}
