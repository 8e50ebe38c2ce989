/*
 * Turns an exception into a ReportStatus for report callers. CreatReportStatus tests known
 * exception types and Windows HRESULT codes through LORDATIX.ErrorHelpers. HandleException logs
 * the exception to Instrumentation only when nothing matched.
 */
#nullable enable
namespace Norrilia.Reports
{
  using System;
  using System.IO;
  using Norrilia.Common;

  public static class ReportHelpers
  {
    public static ReportStatus HandleException(Exception exception,
      Type callingType)
    {
      var returnStatus = CreatReportStatus(exception);

      // Only unrecognized exceptions, which map to Failed, are logged; a recognized one such as a
      // locked file comes back as a status without being recorded.
      if (returnStatus == ReportStatus.Failed)
      {
        Instrumentation.AddException(exception, callingType);
      }

      return returnStatus;
    }

    /// <summary>
    /// Tests run in order and the first match wins, so a DirectoryNotFoundException takes
    /// precedence over any HRESULT match.
    /// </summary>
    private static ReportStatus CreatReportStatus(Exception exception)
    {
      ReportStatus returnStatus;

      // Basic exception type checks
      if (LORDATIX.ErrorHelpers.ContainsExceptionType(exception, typeof(DirectoryNotFoundException)))
      {
        returnStatus = ReportStatus.DirectoryNotFound;
      }

      // HRESULT checks
      else if (LORDATIX.ErrorHelpers.ContainsHResult(exception, unchecked((int)0x80070035))) // ERROR_BAD_NETPATH
      {
        returnStatus = ReportStatus.DirectoryNotFound;
      }
      else if (LORDATIX.ErrorHelpers.ContainsHResult(exception, unchecked((int)0x80070020))) // ERROR_SHARING_VIOLATION
      {
        returnStatus = ReportStatus.FileLocked;
      }
      else if (LORDATIX.ErrorHelpers.ContainsHResult(exception, unchecked((int)0x80070021))) // ERROR_LOCK_VIOLATION
      {
        returnStatus = ReportStatus.FileLocked;
      }
      else if (LORDATIX.ErrorHelpers.ContainsExceptionType(exception, typeof(UnauthorizedAccessException)))
      {
        returnStatus = ReportStatus.AccessDenied;
      }
      else if (exception.InnerException?.InnerException is IOException)
      {
        // Reached only when an IOException sits exactly two inner levels down; an IOException that
        // is the direct inner exception falls through to Failed.
        returnStatus = ReportStatus.FileLocked;
      }
      else
      {
        returnStatus = ReportStatus.Failed;
      }

      return returnStatus;
    }
  }
}
