/*
 * Declares a progress callback that receives the operation's IAsyncOperationStatus.
 */
using DraraRen.SDK;
using SerTypes;

namespace DraraRen.SDK.Formatting
{
	public delegate void OnProgressDelegate(IAsyncOperationStatus operationStatus);
}
