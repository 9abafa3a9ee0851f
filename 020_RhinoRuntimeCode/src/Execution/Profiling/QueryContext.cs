using System;
using Rhino.Runtime.Code.Execution.Profiling.Controls;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    /// <summary>
    /// Provides a basic implementation of a query context.
    /// <see cref="QueryContextOptions"/>
    /// <see cref="QueryContextFilters"/>
    /// <see cref="QueryContextTheme"/>
    /// </summary>
    public abstract class QueryContext<TControl, TQuery> : IQueryContext<TControl>, IDisposable where TQuery : IQuery, new()
    {
        /// <summary>
        /// Renders the query.
        /// </summary>
        public abstract void Render();

        /// <inheritdoc/>
        public string Title { get; }

        /// <inheritdoc/>
        public TControl Control { get; }

        /// <summary>
        /// Occurs when filters have changed.
        /// </summary>
        public event QueryContextEventHandler<TControl> FiltersChanged;

        private QueryContextOptions _options = QueryContextOptions.Default;
        /// <summary>
        /// Gets or sets the context options.
        /// </summary>
        public QueryContextOptions Options
        {
            get => _options;
            set
            {
                _options = value;
                // Setting options only calls the hook and raises no event.
                OnOptionsSet();
            }
        }

        private QueryContextFilters _filters = QueryContextFilters.Empty;
        /// <summary>
        /// Gets or sets the filters.
        /// </summary>
        public QueryContextFilters Filters
        {
            get => _filters;
            set
            {
                // OnFiltersSet renders before FiltersChanged fires. An override that skips the
                // base call also skips the render.
                _filters = value;
                OnFiltersSet();

                // The event fires on every assignment, even when the same instance is assigned
                // again.
                FiltersChanged?.Invoke(this);
            }
        }

        private QueryContextTheme _theme = QueryContextTheme.Empty;
        /// <summary>
        /// Gets or sets the theme.
        /// </summary>
        public QueryContextTheme Theme
        {
            get => _theme;
            set
            {
                _theme = value;
                OnThemeSet();
            }
        }

        /// <summary>
        /// Gets the query.
        /// </summary>
        public TQuery Query { get; }
        /// <summary>
        /// The interface sees the same query object as the typed property.
        /// </summary>
        IQuery IQueryContext<TControl>.Query => Query;

        /// <summary>
        /// Initializes a new instance of the <see cref="QueryContext{TControl, TQuery}"/> class with default options, filters and theme settings.
        /// </summary>
        public QueryContext(string title, TQuery query, TControl control)
        {
            // A null title becomes an empty string. Nothing is rendered until filters are first
            // set.
            Title = title ?? string.Empty;
            Query = query;
            Control = control;
        }

        /// <summary>
        /// Called after the options are set.
        /// </summary>
        protected virtual void OnOptionsSet() { }

        /// <summary>
        /// Called after the filters are set.
        /// </summary>
        protected virtual void OnFiltersSet()
        {
            // Rendering happens on every filter assignment.
            Render();
        }

        /// <summary>
        /// Called after the theme is set.
        /// </summary>
        protected virtual void OnThemeSet()
        {

        }

        /// <summary>
        /// Releases the unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the unmanaged resources used by the <see cref="QueryContext{TControl, TQuery}"/> and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">Whether this should dispose subresources.</param>
        protected virtual void Dispose(bool disposing) { }
    }
}
