/*
 * Result code with Success and Fail, where zero means no result was set.
 */
namespace Norrilia.Common;

public enum FortranReturnValue
{
	Unspecified = 0,
	Success = 1,
	Fail = 2
}
