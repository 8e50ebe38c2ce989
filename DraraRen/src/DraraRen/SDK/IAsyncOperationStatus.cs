/*
 * Read-only status of an asynchronous operation: instance, error, percent done, completion.
 */
using System;

namespace DraraRen.SDK
{
	public interface IAsyncOperationStatus
	{
		object ExecutionInstance { get; }
		Exception ExecutionError { get; }
		byte PercentSucceeded { get; }
		bool IsCompleted { get; }
	}
}
