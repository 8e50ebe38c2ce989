using System;

namespace DraraRen.SDK.Logging
{
  /// <summary>
  /// An exception that is thrown when a problem occurs while opening a project stream.
  /// </summary>
  public class OpenException : ApplicationException
  {
    #region Fields

    private IProjectStream m_ProjectStream;

    #endregion
    #region Con- and Destruction

    /// <summary>
    /// Carries the failing stream so a handler can inspect or retry it.
    /// </summary>
    public OpenException(string message, Exception inner, IProjectStream projectStream)
      : base(message, inner)
    {
      m_ProjectStream = projectStream;
    }

    #endregion
    #region Public Properties

    /// <summary>
    /// Instance of the project stream object that has thrown this exception.
    /// </summary>
    public IProjectStream ProjectStream
    {
      get { return m_ProjectStream; }
    }

    #endregion
  }
}
