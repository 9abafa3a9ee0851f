/*
 * Contracts for a profiling query and an observable collection of queries. A query lists the
 * measures it needs in RequiredMeasures and holds an IQueryResult that callers may replace. It
 * exposes ComputeMetrics and ResetMetrics, and can be asked whether it supports a given control
 * type before building a view context for it. IQueryCollection raises collection-change
 * notifications and checks membership either by instance or by query type.
 */
using System.Collections.Generic;
using System.Collections.Specialized;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IQuery
    {
        #region Properties

        QueryIdentity Id { get; }

        IMeasure[] RequiredMeasures { get; }

        IQueryResult Result { get; set; }

        #endregion

        #region Methods

        void ComputeMetrics();

        void ResetMetrics();

        bool CanView<TControl>();

        IQueryViewContext<TControl> View<TControl>(QueryViewOptions options, QueryViewFilters filters, QueryViewTheme theme);

        #endregion
    }

    public interface IQueryCollection : IEnumerable<IQuery>, INotifyCollectionChanged
    {
        #region Properties

        int Count { get; }

        #endregion

        #region Methods

        bool Contains(IQuery query);

        bool Contains<TQuery>()
            where TQuery : IQuery;

        void Add(IQuery query);

        bool Remove(IQuery query);

        void Clear();

        #endregion
    }
}
