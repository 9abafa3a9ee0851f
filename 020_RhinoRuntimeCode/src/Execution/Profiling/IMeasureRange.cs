/*
 * Contract for a non-generic, enumerable range of measured values that can report whether it
 * contains a given object.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq.Expressions;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IMeasureRange : IEnumerable
    {
        #region Methods

        bool Contains(object value);

        #endregion
    }

}
