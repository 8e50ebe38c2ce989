using System;

namespace DraraRen.SDK.SegregationAnalysis
{

  /// <summary>
  /// Represents a paver stop occuring at a distance from the course start for a certain time span.
  /// </summary>
  public class PaverStop
  {
    #region Construction and Destruction

    /// <summary>
    /// Distance is in meters; the detector converts it to centimeters.
    /// </summary>
    public PaverStop(decimal distance, TimeSpan duration)
    {
      m_Distance = distance;
      m_Duration = duration;
    }

    #endregion

    #region Properties

    /// <summary>
    /// Distance from start in meters. 
    /// </summary>
    public decimal Distance
    {
      get { return m_Distance; }
    }

    /// <summary>
    /// Duration of the stop.
    /// </summary>
    public TimeSpan Duration
    {
      get { return m_Duration; }
    }

    #endregion
    #region Fields

    private decimal m_Distance;
    private TimeSpan m_Duration;

    #endregion

  }
}
