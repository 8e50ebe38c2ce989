/*
 * Shared helpers: one builds a copy name that is not yet taken by probing a caller-supplied
 * lookup, the other maps a failed save's exception to a SaveResult.
 */
using System;
using LORDATIX;
using Norrilia.Languages;

namespace Norrilia.Common;

public static class CommonUtils
{
    public static string CopyName(string? asName, Func<string, bool> ContainsName)
    {
        if (string.IsNullOrEmpty(asName))
        {
            // An empty name is rejected the same way as null.
            throw new ArgumentNullException(nameof(asName));
        }

        string copyName = asName + " - " + Strings.Copy;

        if (ContainsName(copyName))
        {
            // Numbering starts at 2 because the unnumbered form counts as the first copy; for
            // "Road" the names tried after "Road - Copy" are "Road - Copy (2)", "Road - Copy (3)"
            // and so on, until ContainsName returns false.
            int i = 2;
            do
            {
                copyName = string.Format("{0} - {1} ({2})", new object[] { asName, Strings.Copy, i });
                i++;
            }
            while (ContainsName(copyName));
        }

        return copyName;
    }

    public static SaveResult CreateSaveResult(Exception exception)
    {
        SaveResult result;

        // ContainsHResult is given the exception and this HRESULT; a match maps to OutOfDiskSpace,
        // and any other exception becomes Failed.
        if (ErrorHelpers.ContainsHResult(exception, unchecked((int)0x80070070)))
        {
            result = SaveResult.OutOfDiskSpace;
        }
        else
        {
            result = SaveResult.Failed;
        }

        return result;
    }
}
