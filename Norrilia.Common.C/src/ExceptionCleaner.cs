/*
 * Rewrites the messages of I/O and access-denied exceptions in an exception chain to the exception
 * type's full name plus text built from its HRESULT. Inner exceptions are handled first. An
 * exception's own message is replaced in place when reflection allows it; otherwise the exception
 * is wrapped in a CleanedException. Outer exceptions whose inner one was wrapped are wrapped too,
 * so the chain still reaches the new inner exception.
 */
using System;
using System.IO;
using System.Reflection;
using LORDATIX;

namespace Norrilia.Common;

public static class ExceptionCleaner
{
    private static bool CanClean(Exception? exception)
    {
        if (exception is null)
            return false;

        return exception is IOException || exception is UnauthorizedAccessException;
    }

    public static Exception? Clean(Exception? exception)
    {
        if (exception is null)
            return null;

        // Recursion runs to the innermost exception first, so a parent can see whether its inner
        // exception came back as a CleanedException.
        Exception? innerException = Clean(exception.InnerException);

        if (CanClean(exception))
        {
            string message = CreateMessage(exception);

            if (SetMessage(exception, message))
            {
                return exception;
            }
            else
            {
                return new CleanedException(exception, message, innerException);
            }
        }
        else if (innerException is CleanedException)
        {
            string message = CreateMessage(exception);

            return new CleanedException(exception, message, innerException);
        }
        else
        {
            return exception;
        }
    }

    private static string CreateMessage(Exception exception)
    {
        return exception.GetType().FullName + ": " + ErrorHelpers.MessageFromHResult(exception.HResult);
    }

    private static bool SetMessage(Exception? exception, string message)
    {
        if (exception is null)
            return false;

        Type exceptionType = typeof(Exception);

        try
        {
            // Looks up the private "_message" field declared on System.Exception; if it does not
            // exist, the caller falls back to wrapping.
            FieldInfo? messageField = exceptionType.GetField("_message", BindingFlags.Instance | BindingFlags.NonPublic);

            if (messageField is null)
                return false;

            messageField.SetValue(exception, message);

            return true;
        }
        catch
        {
            // Any reflection failure counts as not set, which leads Clean to build a
            // CleanedException instead.
            return false;
        }
    }
}
