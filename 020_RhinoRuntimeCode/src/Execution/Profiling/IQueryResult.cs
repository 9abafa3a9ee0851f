/*
 * Contract for a profiling result: an enumerable set of entries that one or several measure
 * filters can narrow into another result. It can also be queried per measure type for the measure
 * object, its values, or their range, with the caller choosing the value and range types.
 */
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IQueryResult : IEnumerable<IQueryResultEntry>
    {
        #region Properties

        int Count { get; }

        #endregion

        #region Methods

        IQueryResult Filter(IEnumerable<IMeasureFilter> filters);

        IQueryResult Filter(IMeasureFilter filter);

        IQueryResultEntry FirstEntry { get; }

        IQueryResultEntry LastEntry { get; }

        TMeasure GetMeasure<TMeasure>()
            where TMeasure : IMeasure;

        IEnumerable<TValue> GetValues<TMeasure, TValue>()
            where TMeasure : IMeasure;

        TRange GetRange<TMeasure, TRange>()
            where TMeasure : IMeasure;

        #endregion
    }
}
