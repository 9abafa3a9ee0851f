using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    /// <summary>
    /// Defines filters that can be applied to measures.
    /// </summary>
    public sealed class QueryContextFilters : IEnumerable<IMeasureFilter>
    {
        /// <summary>
        /// Gets the default queryContextFilters.
        /// </summary>
        public static QueryContextFilters Empty { get; } = new QueryContextFilters();

        /// <summary>
        /// Empty is one shared instance. No member changes the list, and the With and Without
        /// methods return new collections.
        /// </summary>
        private readonly List<IMeasureFilter> _filters = new List<IMeasureFilter>();

        /// <summary>
        /// Initializes a new instance of the <see cref="QueryContextFilters"/> with by default.
        /// </summary>
        public QueryContextFilters()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="QueryContextFilters"/>.
        /// </summary>
        /// <param name="filters"></param>
        public QueryContextFilters(IEnumerable<IMeasureFilter> filters)
        {
            _filters = new List<IMeasureFilter>(filters);
        }


        /// <summary>
        /// Gets filter if applied.
        /// </summary>
        public TFilter Get<TFilter>() where TFilter : IMeasureFilter
        {
            // Returns the first filter of type TFilter, or the default (null for reference types)
            // when none is present.
            return _filters.OfType<TFilter>().FirstOrDefault();
        }

        /// <summary>
        /// Adds a filter.
        /// </summary>
        public QueryContextFilters WithFirst<TFilter>(TFilter filter) where TFilter : IMeasureFilter
        {
            // Filters assignable to TFilter are removed first, so only the new one of that type
            // remains, at index 0.
            var list = GetExcept<TFilter>();
            list.Insert(0, filter);
            return new QueryContextFilters(list);
        }

        /// <summary>
        /// Adds a filter.
        /// </summary>
        public QueryContextFilters WithLast<TFilter>(TFilter filter) where TFilter : IMeasureFilter
        {
            // As with WithFirst, other filters of the type are removed first, and the new filter
            // goes at the end.
            var list = GetExcept<TFilter>();
            list.Add(filter);
            return new QueryContextFilters(list);
        }

        /// <summary>
        /// Removes a filter.
        /// </summary>
        public QueryContextFilters Without<TFilter>() where TFilter : IMeasureFilter
        {
            return new QueryContextFilters(GetExcept<TFilter>());
        }

        private List<IMeasureFilter> GetExcept<TFilter>()
        {
            System.Type type = typeof(TFilter);
            List<IMeasureFilter> list = new List<IMeasureFilter>();
            foreach (var filter in _filters)
            {
                // The check uses the static TFilter, so filters of derived types are dropped too.
                // Passing IMeasureFilter itself would drop all of them.
                if (!type.IsAssignableFrom(filter.GetType()))
                {
                    list.Add(filter);
                }
            }
            return list;
        }

        /// <inheritdoc/>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <inheritdoc/>
        public IEnumerator<IMeasureFilter> GetEnumerator()
        {
            return _filters.GetEnumerator();
        }
    }
}
