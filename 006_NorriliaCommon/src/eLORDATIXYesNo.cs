namespace Norrilia.Common;

/// <summary>
/// There is no zero member, so default(eLORDATIXYesNo) is neither Yes nor No.
/// </summary>
public enum eLORDATIXYesNo
{
	eLORDATIXYes = 1,
	eLORDATIXNo = 2
}
