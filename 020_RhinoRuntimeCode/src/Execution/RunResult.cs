using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// The result of a code execution.
    /// </summary>
    public class RunResult : Result<Exception>
    {
        #region Factories

        /// <summary>
        /// Create a successful code execution result.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The build system that made this result.</param>
        /// <returns>The new instance.</returns>
        public static RunResult OK(ContextIdentity contextId, BuildKind buildKind)
            => new RunResult(contextId, buildKind, true, false);

        /// <summary>
        /// Create an unsuccessful code execution result.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The build system that made this result.</param>
        /// <param name="exception">The exception occurred.</param>
        /// <returns>The new instance.</returns>
        public static RunResult Errored(ContextIdentity contextId, BuildKind buildKind, Exception exception)
            => new RunResult(contextId, buildKind, false, exception, false);

        /// <summary>
        /// Create an unsuccessful code execution result caused by a restore error.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The build system that made this result.</param>
        /// <param name="exception">The exception occurred.</param>
        /// <returns>The new instance.</returns>
        public static RunResult ErroredOnRestore(ContextIdentity contextId, BuildKind buildKind, Exception exception)
            => new RunResult(contextId, buildKind, false, exception, true);

        #endregion

        #region Constructors

        /// <summary>
        /// Create a blank result.
        /// </summary>
        protected RunResult() : base() {}

        /// <summary>
        /// Create a result with the given values.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <param name="success">The state of success.</param>
        /// <param name="isRestoreErr">The state of being a restore error.</param>
        protected RunResult(ContextIdentity contextId, BuildKind buildKind, bool? success, bool isRestoreErr) : base(success)
        {
            // This constructor and the five-argument one set the restore flag, and the RunResult
            // copy constructor copies it; the copy constructor taking a plain result leaves it false.
            IsRestoreError = isRestoreErr;
            ContextId = contextId;
            BuildKind = buildKind;
        }

        /// <summary>
        /// Create a result with the given values.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <param name="success">The state of success.</param>
        /// <param name="exception">The exception in the case of an unsuccessful attempt.</param>
        /// <param name="isRestoreErr">The state of being a restore error.</param>
        protected RunResult(ContextIdentity contextId, BuildKind buildKind, bool? success, Exception exception, bool isRestoreErr) : base(success, exception)
        {
            IsRestoreError = isRestoreErr;
            ContextId = contextId;
            BuildKind = buildKind;
        }

        /// <summary>
        /// Create a result by copying the relevant properties from <paramref name="result"/>.
        /// </summary>
        /// <param name="contextId">The identity of the triggering Grasshopper context.</param>
        /// <param name="buildKind">The asset type built.</param>
        /// <param name="result">The result to copy from.</param>
        protected RunResult(ContextIdentity contextId, BuildKind buildKind, Result<Exception> result) : base(result)
        {
            // Takes success and exception from a plain result; the restore flag stays false.
            ContextId = contextId;
            BuildKind = buildKind;
        }

        /// <summary>
        /// Create a result by copying the relevant properties from <paramref name="result"/>.
        /// </summary>
        /// <param name="result">The result to copy from.</param>
        protected RunResult(RunResult result) : base(result)
        {
            // The restore flag is copied along with the context and build kind.
            IsRestoreError = result.IsRestoreError;
            ContextId = result.ContextId;
            BuildKind = result.BuildKind;
        }
        #endregion

        #region Interfaces

        ///<inheritdoc/>
        public bool TryGetCompileException(out CompileException exception)
        {
            // The first try asks the base for a CompileException held directly; if that fails, an
            // exception of another type may still wrap one as its inner exception.
            if (TryGetException(out exception)) return true;
            else
            {
                // Reached when the held exception is not itself a CompileException, or when there
                // is none.
                if (TryGetException(out var ex))
                {
                    // Only one level is unwrapped; a CompileException nested two levels deep is
                    // not found.
                    exception = ex.InnerException as CompileException;
                    return exception != null;
                }
            }

            // With no exception at all, the out value stays null from the first try.
            return false;
        }

        /// <inheritdoc/>
        public bool TryGetExecuteException(out ExecuteException exception)
            => TryGetException(out exception);
        #endregion

        /// <summary>
        /// Gets an empty result.
        /// </summary>
        public static RunResult Empty { get; } = new RunResult();

        /// <summary>
        /// Defaults to ContextIdentity.Empty so the blank constructor used by Empty never leaves
        /// the context null.
        /// </summary>
        public ContextIdentity ContextId { get; } = ContextIdentity.Empty;

        /// <summary>
        /// Gets the enum value representing the asset building system that has build this result.
        /// </summary>
        public BuildKind BuildKind { get; }

        /// <summary>
        /// Gets the state of being a restore error.
        /// </summary>
        public bool IsRestoreError { get; }

        #region Logical operators

        /// <summary>
        /// Apply the Logical AND operator on <paramref name="left"/> with <paramref name="right"/>.
        /// </summary>
        /// <param name="left">The left operand.</param>
        /// <param name="right">The right operand.</param>
        /// <returns>The resulting value.</returns>
        public static RunResult operator &(RunResult left, RunResult right)
        {
            // If left and right are equal or at least one has result
            if (((left.BuildKind == right.BuildKind) && left.HasResult) || right.HasResult)
            {
                // An unknown success (null) counts as true here, so an operand with no outcome
                // does not turn the combined result into a failure. For example, null AND false
                // gives false, and null AND null gives true.
                var s = left.m_success.GetValueOrDefault(true) && right.m_success.GetValueOrDefault(true);
                // The left exception wins when both sides carry one; the right exception is only a
                // fallback.
                var e = left.m_exception ?? right.m_exception;
                // A failure with no exception to report gives Empty instead of a failed result
                // without a cause. The context is dropped, and the build kind and restore flag
                // come from the left operand.
                if (s || (!s && e != null))
                    return new RunResult(ContextIdentity.Empty, left.BuildKind, s, s ? null : e, left.IsRestoreError);
                else
                    return Empty;
            }
            else return Empty;
        }

        /// <summary>
        /// Apply the Logical OR operator on <paramref name="left"/> with <paramref name="right"/>.
        /// </summary>
        /// <param name="left">The left operand.</param>
        /// <param name="right">The right operand.</param>
        /// <returns>The resulting value.</returns>
        public static RunResult operator |(RunResult left, RunResult right)
        {
            // If left and right are equal or at least one has result
            if (((left.BuildKind == right.BuildKind) && left.HasResult) || right.HasResult)
            {
                // Unlike AND, an unknown success counts as false here, so null OR null is false,
                // and it gives Empty unless some exception is present.
                var s = left.m_success.GetValueOrDefault() || right.m_success.GetValueOrDefault();
                var e = left.m_exception ?? right.m_exception;
                // On success the exception is discarded even if one operand failed, so OR reports
                // a pass as soon as either side passed.
                if (s || (!s && e != null))
                    return new RunResult(ContextIdentity.Empty, left.BuildKind, s, s ? null : e, left.IsRestoreError);
                else
                    return Empty;
            }
            else return Empty;
        }
        #endregion

        #region Comparison methods

        /// <inheritdoc/>
        public override bool Equals(Result<Exception> other)
            => base.Equals(other) && ((other as RunResult == null) || ContextId == (other as RunResult).ContextId && BuildKind == (other as RunResult).BuildKind);

        /// <inheritdoc/>
        public override int GetHashCode() => BuildKind.GetHashCode();
        #endregion
    }
}
