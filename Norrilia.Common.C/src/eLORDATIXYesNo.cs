namespace Norrilia.Common;

/// <summary>
/// Unknown (0) is the default, neither Yes nor No; the native library relies on Yes = 1, No = 2.
/// </summary>
public enum eLORDATIXYesNo
{
	Unknown = 0,
	eLORDATIXYes = 1,
	eLORDATIXNo = 2,
	Yes = eLORDATIXYes,
	No = eLORDATIXNo,
	isYES = eLORDATIXYes,
	isNO = eLORDATIXNo
}
