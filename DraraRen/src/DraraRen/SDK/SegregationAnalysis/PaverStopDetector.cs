namespace DraraRen.SDK.SegregationAnalysis
{
  /// <summary>
  /// Implementes a paver stop detector.
  /// </summary>
  class PaverStopDetector
  {
    #region Construction and Destruction

    /// <summary>
    /// Constructs a <see cref="PaverStopDetector"/> assigning list of stops.
    /// </summary>
    /// <param name="paverStops">List of <see cref="PaverStop"/>s</param>
    /// <param name="distanceBefore">Distance before the start of the stop.</param>
    /// <param name="distanceAfter">Distance after the end of the stop.</param>
    public PaverStopDetector(PaverStop[] paverStops, int distanceBefore, int distanceAfter)
    {
      m_paverStops = paverStops;
      m_distanceBefore = distanceBefore;
      m_distanceAfter = distanceAfter;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Determines wether the distance in cm is in a paver stop taking distancebefore/after into account. 
    /// </summary>
    /// <param name="distanceInCm">distance in cm.</param>
    /// <returns></returns>
    public bool IsDistanceInPaverStop(int distanceInCm)
    {
      // Detection is forward-only: queries must come in ascending distance, because passed stops
      // are never revisited.
      if (m_paverStops != null && m_paverStops.Length > m_currentPaverStopIndex)
      {
        while (m_currentPaverStopIndex < m_paverStops.Length)
        {
          var paverStop = m_paverStops[m_currentPaverStopIndex];
          ERelationToPaverStop relation = GetRelationToPaverStop(paverStop, distanceInCm);
          switch (relation)
          {
            case ERelationToPaverStop.Before:
              return false;
            case ERelationToPaverStop.Within:
              return true;
            case ERelationToPaverStop.After:
              // This stop is behind the distance, so move on to the next; stops must be sorted by
              // distance.
              m_currentPaverStopIndex++;
              continue;
            default:
              m_currentPaverStopIndex++;
              continue;

          }
        }
      }

      return false;
    }

    /// <summary>
    /// Determines the relation of the distance in cm to the stop considering distance before and after the stop.
    /// </summary>
    /// <param name="paverStop">The paver stop to check against.</param>
    /// <param name="distance">The distance in cm.</param>
    /// <returns></returns>
    private ERelationToPaverStop GetRelationToPaverStop(PaverStop paverStop, int distance)
    {
      // Stop distance is converted from m to cm and truncated to an integer before the margins are
      // applied. Example: a stop at 5 m with margins 100 and 200 covers 400 to 700 cm inclusive.
      int stopWithDistanceBefore = (int) (paverStop.Distance * 100) - m_distanceBefore;
      if (distance < stopWithDistanceBefore)
        return ERelationToPaverStop.Before;

      int stopWithDistanceAfter = (int) (paverStop.Distance * 100) + m_distanceAfter;
      if (stopWithDistanceAfter < distance)
        return ERelationToPaverStop.After;

      return ERelationToPaverStop.Within;
    }

    #endregion

    #region fields

    /// <summary>
    /// Current paver stop to check
    /// </summary>
    private int m_currentPaverStopIndex;
    private int m_distanceBefore;
    private int m_distanceAfter;
    private PaverStop[] m_paverStops;

    #endregion
  }
}
