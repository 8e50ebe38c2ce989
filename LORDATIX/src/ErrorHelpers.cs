/*
 * Turns an HRESULT into the runtime's message text, and searches an exception along with its chain
 * of inner exceptions for a given type or HResult.
 */
using System;
using System.Runtime.InteropServices;

namespace LORDATIX
{
	public static class ErrorHelpers
	{
		public static string MessageFromHResult(int errorCode)
		{
			return Marshal.GetExceptionForHR(errorCode).Message;
		}

		public static bool ContainsExceptionType(Exception exception, Type type)
		{
			if (exception == null)
				return false;

			// The type must match exactly, so a derived exception type does not count as a match.
			if (exception.GetType() == type)
				return true;

			return ErrorHelpers.ContainsExceptionType(exception.InnerException, type);
		}

		public static bool ContainsHResult(Exception exception, int hResult)
		{
			if (exception == null)
				return false;

			if (exception.HResult == hResult)
				return true;

			return ErrorHelpers.ContainsHResult(exception.InnerException, hResult);
		}
	}
}
