/*
 * Tracks a hot span across thermal rows. It starts as a single row with one peak temperature;
 * callers can then move the ending row and raise the maximum, while the beginning row stays fixed
 * after construction.
 */
using SerTypes;

namespace DraraRen.SDK.SegregationAnalysis
{    
    /// <summary>
    /// Represents an hotspot spanning multipe locations.
    /// </summary>
    public class HotLocation {
      public static readonly short TempThresholdTenthDegrees = 1767;
      public static readonly short MinWidthInCM = 30;
      
      private ThermalRow _BeginningSampleRow;
      private ThermalRow _EndingSampleRow;
      private short _TemperatureMax;

      public short TemperatureMax {
        get { return _TemperatureMax; }
        set { _TemperatureMax = value; }
      }

      public ThermalRow EndingLocation
      {
        get { return _EndingSampleRow; }
        set { _EndingSampleRow = value; }
      }

      public ThermalRow BeginningLocation
      {
        get { return _BeginningSampleRow; }
      }
      
      /// <summary>
      /// Beginning and ending start as the same row, so a one-row span is complete before any
      /// extension.
      /// </summary>
      public HotLocation(ThermalRow beginning, short temperature)
      {
        _BeginningSampleRow = beginning;
        _EndingSampleRow = beginning;
        _TemperatureMax = temperature;
      }
  }
}
