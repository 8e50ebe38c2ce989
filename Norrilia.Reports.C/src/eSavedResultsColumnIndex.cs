/*
 * Zero-based column positions for saved results: key, name, timestamp.
 */
namespace Norrilia.Reports
{
  #region Enumerated Types
  public enum eSavedResultsColumnIndex
  {
    Key = 0,
    Name = 1,
    Timestamp = 2
  }
  #endregion
}
