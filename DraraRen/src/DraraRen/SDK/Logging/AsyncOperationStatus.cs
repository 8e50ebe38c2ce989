using System;

namespace DraraRen.SDK.Logging
{
  /// <summary>
  /// An execution status of asynchronous operations.
  /// </summary>
  public class AsyncOperationStatus : IAsyncOperationStatus
  {
    #region Fields

    private byte m_PercentSucceeded;
    private double m_PositionAt100Percent;
    private Exception m_ExecutionError;
    private object m_ExecutionInstance;
    private bool m_IsCompleted;

    #endregion
    #region Con- and Destruction

    /// <summary>
    /// The instance is exposed as ExecutionInstance so callers can tell which operation reports
    /// this status.
    /// </summary>
    public AsyncOperationStatus(object executionInstance)
    {
      m_ExecutionInstance = executionInstance;
    }

    #endregion
    #region Helper Methods

    /// <summary>
    /// Converts a byte position into a clamped percentage, e.g. 250 of 1000 gives 25.
    /// SetPositionAt100Percent must be called first; with zero the division yields infinity or NaN.
    /// </summary>
    public void SetProgress(long position)
    {
      m_PercentSucceeded = (byte) Math.Max(0, Math.Min(100, position / m_PositionAt100Percent * 100));
    }

    /// <summary>
    /// Stored as given with no clamping, so values above 100 are kept.
    /// </summary>
    public void SetProgress(byte percentage)
    {
      m_PercentSucceeded = percentage;
    }

    public void SetPositionAt100Percent(long positionAt100Percent)
    {
      m_PositionAt100Percent = positionAt100Percent;
    }

    public void SetOperationException(Exception ex)
    {
      m_ExecutionError = ex;
    }

    /// <summary>
    /// There is no way to clear completion once set; create a new status for each operation.
    /// </summary>
    public void SetIsCompleted()
    {
      m_IsCompleted = true;
    }

    #endregion
    #region IAsyncOperationStatus Members

    /// <summary>
    /// An instance that is executing the asynchronous operation.
    /// </summary>
    public object ExecutionInstance
    {
      get { return m_ExecutionInstance; }
    }

    /// <summary>
    /// An exception that was thrown while executing an asynchronous operation.
    /// </summary>
    /// <remarks>
    /// We strongly recommend to checkt wether an unexpected exception occurred or not.
    /// </remarks>
    public Exception ExecutionError
    {
      get { return m_ExecutionError; }
    }

    /// <summary>
    /// Tells how far an operation is completed.
    /// </summary>
    /// <value>Value between 0 and 100 and reprents a percentage value.</value>
    public byte PercentSucceeded
    {
      get { return m_PercentSucceeded; }
    }

    /// <summary>
    /// Indicates whether an asynchronous operation is finished or not.
    /// </summary>
    public bool IsCompleted
    {
      get { return m_IsCompleted; }
    }

    #endregion
  }
}
