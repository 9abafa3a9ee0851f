/*
 * Contract for a filter that tests a measured value through Passes and carries an Exclude flag
 * that callers can set.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IMeasureFilter
    {
        #region Properties

        bool Exclude { get; set; }

        #endregion

        #region Methods

        bool Passes(object value);

        #endregion
    }
}
