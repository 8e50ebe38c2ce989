namespace Norrilia.Reports
{
  public enum ReportStatus
  {
    None = 0,

    Success = 1,
    Failed = 2,

    /// <summary>
    /// Values from here on continue from 3, so inserting or reordering members shifts their
    /// numbers.
    /// </summary>
    ExcelRowLimitExceeded,
    FileLocked,
    DirectoryNotFound,
    ExcelFileLocked,
    AccessDenied, //user does not have proper authorization to access the file
    PathTooLong,
  }
}
