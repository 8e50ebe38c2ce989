/*
 * Outcome of a save; Fail is only an alias of Failed and shares the value 2.
 */
namespace Norrilia.Common;

public enum SaveResult
{
	Undefined = 0,
	Success = 1,
	Failed = 2,
	OutOfDiskSpace = 3,
	Fail = Failed,
}
