/*
 * When enabled, replaces the exception on each finished log record with its ExceptionCleaner
 * output before handing the record on to the base processor.
 */
using OpenTelemetry;
using OpenTelemetry.Logs;

namespace Norrilia.Common;

public class LogProcessor : BaseProcessor<LogRecord>
{
    public bool CanCleanExceptions { get; set; }

    public override void OnEnd(LogRecord data)
    {
        if (CanCleanExceptions && data.Exception is not null)
        {
            var exception = ExceptionCleaner.Clean(data.Exception);

            data.Exception = exception;
        }

        base.OnEnd(data);
    }
}
