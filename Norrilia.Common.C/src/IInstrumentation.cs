/*
 * Tracing contract that exposes an ActivitySource, starts named activities and can be disposed.
 */
using System.Diagnostics;

namespace Norrilia.Common;

public interface IInstrumentation
{
	ActivitySource ActivitySource { get; }

	void Dispose();

	Activity StartActivity( string name );
}
