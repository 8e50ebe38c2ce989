using System;

namespace TELVORIX.PaveIR.PPM.SDK.Modules {
  /// <summary>
  /// Beschreibt ein Analysemodul
  /// </summary>
  public abstract class AnalyserBase {
    public AnalyserBase(Boolean global) {
      this.global = global;
    }  // public AnalyserBase()

    protected abstract ModuleDataBase processData(IDataAccess dataAccess, Object[] args);

    private ModuleDataBase workResult = null;
    private IDataAccess dataAccess = null;
    private Boolean busy = false;
    private Boolean isStopRequested = false;
    private Boolean global = false;
    private object[] args = null;
    private int smoothingFilterWidth = 0;

    #region Properties

    public int SmoothingFilterWidth {
      get {
        return smoothingFilterWidth;
      }
      set {
        smoothingFilterWidth = value;
      }
    }

    public Boolean IsGlobalAnalysis {
      get {
        return global;
      }
    }  // public Boolean IsGlobalAnalysis

    public Boolean IsBusy {
      get {
        return busy;
      }
    }  // public Boolean IsBusy

    /// <summary>
    /// Gets the work result.
    /// </summary>
    /// <value>The work result.</value>
    /// <seealso cref="ModuleDataBase"/>
    /// <remarks>Null, wenn die Analyse noch nicht abgeschlossen ist.</remarks>
    public ModuleDataBase Result {
      get {
        return (this.workResult);
      }
    }  // public ModuleDataBase WorkResult


    /// <summary>
    /// Gets whether the analysis shall be stopped.
    /// </summary>
    /// <value>Whether the analysis shall be stopped.</value>
    public Boolean IsStopRequested {
      get {
        return this.isStopRequested;
      }
    }  // public Boolean IsStopRequested

    #endregion Properties


    /// <summary>
    /// Trigger die Analyse
    /// </summary>
    /// <param name="dataAccess">Zugriff auf die Messdaten</param>
    /// <param name="args">Argumente der Analyse</param>
    public void DoWork(IDataAccess dataAccess, Object[] args) {
      // A call made while busy is ignored without notice, including its arguments.
      if (this.IsBusy)
        return;

      this.busy = true;
      this.isStopRequested = false;

      this.dataAccess = dataAccess;
      this.args = args;
      this.workResult = null;

      // The work runs on the calling thread, so DoWork returns only after processData has
      // finished.
      this.doActualWork();
    }


    public void StopWork()
    {
      // This only sets a flag; processData must poll IsStopRequested for it to have any effect.
      this.isStopRequested = true;
    }


    private void doActualWork() 
    {
      // If processData throws, busy is still reset, so later DoWork calls are accepted.
      try
      {
        this.workResult = this.processData(dataAccess, args);
      }
      finally
      {
        this.busy = false;
      }
    }

    protected double[] smoothValues ( double[] rawValues )
    {
      // A width of 0 returns the input array itself, not a copy.
      if(smoothingFilterWidth == 0) return rawValues;

      var result = new double[rawValues.Length];

      for (int i = 0; i < rawValues.Length; ++i)
      {
        // This is a moving average over up to 2*width+1 values; near the edges, the window is cut
        // short and the average uses fewer values, e.g. a width of 1 at index 0 averages 2 values.
        int from = Math.Max(0, i - smoothingFilterWidth);
        int to = Math.Min(rawValues.Length - 1, i + smoothingFilterWidth);

        int count = 0;
        double sum = 0;
        for (int k = from; k <= to; ++k)
        {
          sum += rawValues[k];
          ++count;
        }
        double avg = sum / count;
        result[i] = avg;
      }

      
    return result;
    }
  }  // public abstract class AnalyserBase
}  // namespace TELVORIX.PaveIR.PPM.SDK.Modules
