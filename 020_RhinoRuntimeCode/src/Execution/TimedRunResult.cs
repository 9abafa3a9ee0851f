using System;
using System.Text;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// The result of a code execution with a time stamp.
    /// </summary>
    public class TimedRunResult : RunResult
    {
        #region Factories

        /// <summary>
        /// Create a successful code execution result.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <returns>The new instance.</returns>
        public new static TimedRunResult OK(ContextIdentity contextId, BuildKind buildKind)
            => new TimedRunResult(contextId, buildKind, true, null);

        /// <summary>
        /// Create an unsuccessful code execution result.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <param name="exception">The exception occurred.</param>
        /// <returns>The new instance.</returns>
        public new static TimedRunResult Errored(ContextIdentity contextId, BuildKind buildKind, Exception exception)
            => new TimedRunResult(contextId, buildKind, false, exception);
        #endregion

        #region Constructors
        /// <summary>
        /// Create a blank result.
        /// </summary>
        protected TimedRunResult() : base() {}

        /// <summary>
        /// Create a result with the given values.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <param name="success">The state of success.</param>
        /// <param name="exception">The exception in the case of an unsuccessful attempt.</param>
        protected TimedRunResult(ContextIdentity contextId, BuildKind buildKind, bool? success, Exception exception) : base(contextId, buildKind, success, exception, false)
        {}

        /// <summary>
        /// Create a result by copying the relevant properties from <paramref name="result"/>.
        /// </summary>
        /// <param name="result">The result to copy from.</param>
        /// <param name="duration">The duration of the build.</param>
        public TimedRunResult(RunResult result, TimeSpan duration) : base(result)
        {
            // Duration keeps whatever is passed in, including negative values; only the blank and
            // protected constructors leave it at TimeSpan.Zero.
            Duration = duration;
        }
        #endregion

        /// <summary>
        /// Gets an empty result.
        /// </summary>
        public new static TimedRunResult Empty { get; } = new TimedRunResult();

        /// <summary>
        /// Gets a <see cref="TimeSpan"/> presenting the time between start and end of a code's execution.
        /// </summary>
        public TimeSpan Duration { get; } = TimeSpan.Zero;

        /// <summary>
        /// Gets the duration as a human-readable string.
        /// </summary>
        /// <returns>The duration.</returns>
        public string GetDuration()
        {
            var elapsed = new StringBuilder();
            // TotalMinutes covers hours and days as well, so 1 h 2 min 3.004 s prints as "62m 3s
            // 4ms".
            if (Duration.TotalMinutes >= 1)
            {
                elapsed.Append((long)Duration.TotalMinutes);
                elapsed.Append("m ");
            }

            // Seconds is only the 0–59 part, so whole-second zeroes are left out, for example 2
            // min 0.5 s prints as "2m 500ms".
            if (Duration.Seconds > 0)
            {
                elapsed.Append(Duration.Seconds);
                elapsed.Append("s ");
            }
            // Milliseconds are always written, so a zero duration prints as "0ms".
            elapsed.Append(Duration.Milliseconds);
            elapsed.Append("ms");
            return elapsed.ToString();
        }

        #region Logical operators
        /// <summary>
        /// Apply the Logical AND operator on <paramref name="left"/> with <paramref name="right"/>.
        /// </summary>
        /// <param name="left">The left operand.</param>
        /// <param name="right">The right operand.</param>
        /// <returns>The resulting value.</returns>
        public static TimedRunResult operator &(TimedRunResult left, TimedRunResult right)
            => new TimedRunResult(left as RunResult & right as RunResult, left.Duration + right.Duration);
        #endregion

        #region Comparison methods

        /// <inheritdoc/>
        public override bool Equals(Result<Exception> other)
            => base.Equals(other) && ((other as TimedRunResult == null) || Duration == (other as TimedRunResult).Duration);
        #endregion
    }
}
