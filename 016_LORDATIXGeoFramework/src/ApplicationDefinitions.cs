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
    NewZealand = 8
  }

  public enum eHemisphere
  {
    Undefined = 0,
    North = 1,
    South = 2
  }

  /// <summary>
  /// Failed is 0, so a default ScalarResult reads as Failed.
  /// </summary>
  public enum eConversionResult
  {
    Failed = 0,
    Success = 1
  }
}
