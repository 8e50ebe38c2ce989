using System;
using DraraRen.SDK;
using SerTypes;

namespace DraraRen.SDK.Formatting
{
	/// <summary>
	/// Delegate for progress in percent
	/// </summary>
	public delegate void OnProgressDelegate2(IAsyncOperationStatus operationStatus);
}
