/*
 * Holds a source name and version and builds a new ActivitySource from them on every call, so each
 * returned source is a separate disposable object.
 */
using System.Diagnostics;

namespace Norrilia.Common;

public class ActivitySourceFactory
{
    private readonly string _activitySourceName;
    private readonly string _version;

    public ActivitySourceFactory(string activitySourceName, string version)
    {
        _activitySourceName = activitySourceName;
        _version = version;
    }

    public ActivitySource CreateInstance()
    {
        return new ActivitySource(_activitySourceName, _version);
    }
}
