/*
 * Stamps the user id given at construction onto activities as the "enduser.id" tag, as an
 * OpenTelemetry processor that runs when each activity starts.
 */
using OpenTelemetry;
using System.Diagnostics;

namespace Norrilia.Common;

public class ActivityProcessor : BaseProcessor<Activity>
{
    private readonly string _userId;

    public ActivityProcessor(string userId)
    {
        _userId = userId;
    }

    public override void OnStart(Activity data)
    {
        // Only activities marked for full data get the tag.
        if (data.IsAllDataRequested)
        {
            data.SetTag("enduser.id", _userId);
        }

        base.OnStart(data);
    }
}
