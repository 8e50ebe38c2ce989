using System.Diagnostics;
using Microsoft.Extensions.Logging.Abstractions;
using Norrilia.Common;

namespace Norrilia.WPFContent;

/// <summary>
/// The program's one shared Instrumentation (set at start by Program.Main), through which the views
/// start their activities. Until then a silent one stands, so StartActivity returns null.
/// </summary>
public static class TelemetryHelpers
{
    public static Instrumentation Instrumentation { get; set; } = new Instrumentation(NullLoggerFactory.Instance, new ActivitySource("Norrilia"));
}
