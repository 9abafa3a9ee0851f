/*
 * Disposable profiling query view that exposes its control and title, raises FiltersChanged, and
 * renders the query on demand.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Profiling
{
	public interface IQueryContext<TControl> : IDisposable
	{
		string Title { get; }
		TControl Control { get; }

		event QueryContextEventHandler<TControl> FiltersChanged;

		QueryContextOptions Options { set; get; }
		QueryContextFilters Filters { set; get; }
		QueryContextTheme Theme { set; get; }

		IQuery Query { get; }

		void Render();
	}
}
