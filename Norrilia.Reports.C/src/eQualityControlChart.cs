/*
 * Chart kinds for quality control; a default-initialized value is None.
 */
namespace Norrilia.Reports
{
  public enum eQualityControlChart
  {
    None = 0,
    Temperature,
    Speed,
    Segregation,
    Differential
  }
}
