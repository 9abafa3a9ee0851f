using System;
using Rhino.Runtime.Code.Execution.Profiling.Measures;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Class initializer for measures
  /// </summary>
  /// <typeparam name="TMeasurePoint">Type of measure reading returned by the measure.</typeparam>
  /// <typeparam name="TMeasureRange">Type of range of measurements for individual reading.</typeparam>
  public abstract class Measure<TMeasurePoint, TMeasureRange> : IMeasure
    where TMeasurePoint : struct
    where TMeasureRange : class, IMeasureRange
  {
    /// <inheritdoc />
    public abstract MeasureIdentity Id { get; }

    /// <inheritdoc />
    object IMeasure.Compute(ExecFrame frame)
    {
      // Through IMeasure the reading comes back boxed as object, and callers must unbox it to
      // TMeasurePoint. Implementations override the typed Compute below, not this.
      return Compute(frame);
    }

    /// <inheritdoc />
    IMeasureRange IMeasure.ComputeRange(IQueryResult results)
    {
      // The class constraint on TMeasureRange lets the typed range be returned as IMeasureRange
      // without conversion. A null range from ComputeRange passes through unchanged.
      return ComputeRange(results);
    }

    /// <summary>
    /// Compute a single measurement from frame data.
    /// </summary>
    /// <param name="frame">Input frame.</param>
    /// <returns>Computed measure in the specified type.</returns>
    public abstract TMeasurePoint Compute(ExecFrame frame);

    /// <summary>
    /// Compute the range of measurements from query results.
    /// </summary>
    /// <param name="results">Input results.</param>
    /// <returns>Range of measurement results.</returns>
    public abstract TMeasureRange ComputeRange(IQueryResult results);

    /// <summary>
    /// Start the measurement process. Most of the time, they will be inherited by their parent profiler, however, in
    /// some cases, they can start their own.
    /// </summary>
    public virtual void Begin()
    {
    }

    /// <summary>
    /// End the measurement process. Most of the time, they will be inherited by their parent profiler, however, in
    /// some cases, they can end their own.
    /// </summary>
    public virtual void End()
    {
    }

    /// <inheritdoc />
    public virtual void Reset()
    {
    }
  }
}
