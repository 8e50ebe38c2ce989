/*
 * Holds the ActivitySource used to start server activities and a process-wide logger factory, and
 * routes errors either to the current activity or to a log. The constructor overwrites the static
 * LoggerFactory, so the static helpers log through the factory of the most recently constructed
 * instance; before any construction they use the null factory, which discards everything. With a
 * current activity, native events become activity events with error status; without one they are
 * logged. Exceptions are logged in every case, optionally cleaned first, and mark any current
 * activity as failed.
 */
using System;
using System.Diagnostics;
using Microsoft.Extensions.Logging;

namespace Norrilia.Common;

public class Instrumentation : IDisposable, IInstrumentation
{
    private bool disposedValue;

    public ActivitySource ActivitySource { get; }
    /// <summary>
    /// Static and shared by every instance and every static helper; it starts as the null factory
    /// so logging calls work before any instance exists.
    /// </summary>
    public static ILoggerFactory LoggerFactory { get; private set; } = Microsoft.Extensions.Logging.Abstractions.NullLoggerFactory.Instance;
    /// <summary>
    /// Read by the AddException overloads that take a Type or an ILogger to decide whether to run
    /// ExceptionCleaner before logging.
    /// </summary>
    public static bool CanCleanExceptions { get; set; }

    public Instrumentation(ILoggerFactory loggerFactory, ActivitySource activitySource)
    {
        LoggerFactory = loggerFactory;
        ActivitySource = activitySource;
    }

    /// <summary>
    /// The disposedValue flag makes repeated Dispose calls do nothing; disposing also disposes the
    /// static LoggerFactory that the static helpers use.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (!disposedValue)
        {
            if (disposing)
            {
                ActivitySource.Dispose();
                LoggerFactory.Dispose();
            }

            disposedValue = true;
        }
    }

    public void Dispose()
    {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }

    public Activity? StartActivity(string name)
    {
        // ActivitySource.StartActivity returns null when no listener samples the source, so
        // callers must allow for a null activity.
        return ActivitySource.StartActivity(name, ActivityKind.Server);
    }

    public static void AddError(FortranEvent fortranEvent, ILogger logger)
    {
        // Activity.Current is the ambient activity of the current async flow, so the outcome
        // depends on which activity the caller is running inside.
        var activity = Activity.Current;
        if (activity is null)
        {
            logger.LogError("{Source}: {Description}", fortranEvent.Source, fortranEvent.Description);
        }
        else
        {
            activity.AddEvent(fortranEvent.ToActivityEvent());
            activity.SetStatus(ActivityStatusCode.Error);
        }
    }

    public static void AddError(FortranEvent fortranEvent, Type type)
    {
        var activity = Activity.Current;
        if (activity is null)
        {
            LoggerFactory.CreateLogger(type).LogError("{Source}: {Description}", fortranEvent.Source, fortranEvent.Description);
        }
        else
        {
            activity.AddEvent(fortranEvent.ToActivityEvent());
            activity.SetStatus(ActivityStatusCode.Error);
        }
    }

    public static void AddException<T>(Exception exception)
    {
        // Logged with an empty message so the exception itself carries the detail; unlike the
        // other overloads, this one does not consult CanCleanExceptions.
        LoggerFactory.CreateLogger<T>().LogError(exception, "");
        Activity.Current?.SetStatus(ActivityStatusCode.Error);
    }

    public static void AddException(Exception? exception, Type type)
    {
        Exception? cleanedException = CanCleanExceptions ? ExceptionCleaner.Clean(exception) : exception;
        LoggerFactory.CreateLogger(type).LogError(cleanedException, "");
        Activity.Current?.SetStatus(ActivityStatusCode.Error);
    }

    public static void AddException(Exception? exception, ILogger logger)
    {
        Exception? cleanedException = CanCleanExceptions ? ExceptionCleaner.Clean(exception) : exception;
        logger.LogError(cleanedException, "");
        Activity.Current?.SetStatus(ActivityStatusCode.Error);
    }

    public static void LogError(FortranEvent fortranEvent, ILogger logger)
    {
        // A null logger makes this a no-op because of the null-conditional call.
        logger?.LogError("{Source}: {Description}", fortranEvent.Source, fortranEvent.Description);
    }

    public static void LogError(FortranEvent fortranEvent, Type type)
    {
        LoggerFactory.CreateLogger(type).LogError("{Source}: {Description}", fortranEvent.Source, fortranEvent.Description);
    }
}
