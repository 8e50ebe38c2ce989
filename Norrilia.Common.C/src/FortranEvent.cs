/*
 * Lays out an event record for native interop as two fixed 256-character ANSI strings, a number
 * and an event type, and converts it to an ActivityEvent for tracing.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;
using LORDATIX;

namespace Norrilia.Common;

[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
public struct FortranEvent
{
    [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
    public string Description;

    [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
    public string Source;

    public int Number;

    public EventLogger.eEventType Type;

    public ActivityEvent ToActivityEvent()
    {
        // Only description, source and type are attached as tags.
        var tags = new ActivityTagsCollection();
        tags.Add("description", Description);
        tags.Add("source", Source);
        tags.Add("type", Type);

        return new ActivityEvent("Fortran Event", tags: tags);
    }
}
