/*
 * Contract for one row of a query result: an enumerable of per-measure values, fetched by type,
 * that can be tested against measure filters.
 */
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IQueryResultEntry : IEnumerable<object>
    {
        #region Properties

        int Count { get; }

        #endregion

        #region Methods

        TMeasurePoint GetValue<TMeasurePoint>();

        bool Passes(IEnumerable<IMeasureFilter> filters);

        bool Passes(IMeasureFilter filter);

        #endregion
    }
}
