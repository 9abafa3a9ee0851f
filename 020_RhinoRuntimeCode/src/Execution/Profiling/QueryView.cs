/*
 * Contract for a view of an IQuery hosted in a control of type TControl. Its options, filters and
 * theme can be replaced, it raises FiltersChanged, and Dispose releases it; the handler delegate
 * receives the context itself.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IQueryViewContext<TControl> : IDisposable
    {
        #region Properties

        string Title { get; }

        TControl Control { get; }

        QueryViewOptions Options { get; set; }

        QueryViewFilters Filters { get; set; }

        QueryViewTheme Theme { get; set; }

        IQuery Query { get; }

        #endregion

        #region Events

        event QueryContextEventHandler<TControl> FiltersChanged;

        #endregion

        #region Methods

        void Render();

        #endregion
    }

    public delegate void QueryContextEventHandler<TControl>(IQueryViewContext<TControl> context);
}
