using System;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    /// <summary>
    /// Pairs an expression with its evaluated value; subclasses decide how copies and expansions
    /// are made.
    /// </summary>
    public abstract class DebugExpressionResult<TResult> : IDebugExpressionResult, IEquatable<DebugExpressionResult<TResult>>
    {
        #region Properties

        /// <summary>
        /// The expression associated with the result.
        /// </summary>
        public DebugExpression Expression { get; } = DebugExpression.Empty;

        /// <summary>
        /// Gets the result value.
        /// </summary>
        public TResult Value { get; }

        /// <summary>
        /// Value types are boxed when read through the interface.
        /// </summary>
        object IDebugExpressionResult.Value => Value;

        /// <summary>
        /// Gets whether or not the result was modified by the debugger.
        /// </summary>
        public bool IsModified { get; protected set; }

        #endregion

        #region Constructor

        /// <summary>
        /// Creates a new debug result.
        /// </summary>
        public DebugExpressionResult(DebugExpression expression, TResult value)
        {
            Expression = expression;
            Value = value;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Given a value, constructs a copy of this result with the provided value.
        /// </summary>
        /// <param name="value">The new value to use in the copy.</param>
        /// <returns>A result of the same type as this one with the provided value.</returns>
        public abstract DebugExpressionResult<TResult> WithValue(TResult value);

        /// <summary>
        /// A value that cannot be cast to TResult throws InvalidCastException here.
        /// </summary>
        IDebugExpressionResult IDebugExpressionResult.WithValue(object value) => WithValue((TResult)value);

        #endregion

        #region Expansion Methods

        /// <summary>
        /// Gets whether or not the result of the given expression can be expanded.
        /// </summary>
        public abstract bool CanExpand { get; }

        /// <summary>
        /// Expands the result of this expression into a list of expression results.
        /// </summary>
        public abstract DebugExpressionResult<TResult>[] Expand();

        /// <summary>
        /// Arrays are covariant, so the typed array is returned as it is without copying.
        /// </summary>
        IDebugExpressionResult[] IDebugExpressionResult.Expand()
        {
            return Expand();
        }

#endregion

        #region IEquatable<DebugExpressionResult<TResult>> Members

        public bool Equals(DebugExpressionResult<TResult> other)
        {
            if (other == null)
            {
                return false;
            }

            return object.Equals(Expression, other.Expression) && object.Equals(Value, other.Value);
        }

        public override bool Equals(object obj) => Equals(obj as DebugExpressionResult<TResult>);

        #endregion

        #region Object Overrides

        public override int GetHashCode()
        {
            // Unchecked so overflow wraps instead of throwing; the result is (17 * 23 + expression
            // hash) * 23 + value hash.
            unchecked
            {
                var hashCode = 17;

                hashCode = hashCode * 23 + Expression.GetHashCode();
                hashCode = hashCode * 23 + Value.GetHashCode();

                return hashCode;
            }
        }

        public override string ToString() => string.Format("{0} => {1}", Expression, Value);

        #endregion
    }

    public sealed class DebugExpressionStringResult : DebugExpressionResult<string>
    {
        public DebugExpressionStringResult(DebugExpression expression, string result)
            : base(expression, result)
        {

        }

        public override bool CanExpand { get; } = false;

        /// <summary>
        /// An equal value returns this same instance and clears its IsModified flag; any other
        /// value yields a new result marked modified.
        /// </summary>
        public override DebugExpressionResult<string> WithValue(string value)
        {
            if (Value.Equals(value))
            {
                IsModified = false;
                return this;
            }
            else
            {
                var modified = new DebugExpressionStringResult(Expression, value);

                modified.IsModified = true;

                return modified;
            }
        }

        public override DebugExpressionResult<string>[] Expand() => Array.Empty<DebugExpressionResult<string>>();
    }

    public sealed class DebugExpressionVariableResult : DebugExpressionResult<ExecVariable>
    {
        public DebugExpressionVariableResult(ExecVariable result)
            : base(new DebugExpression(result.Id), result)
        {

        }

        public DebugExpressionVariableResult(DebugExpression expression, ExecVariable result)
            : base(expression, result)
        {

        }

        public override bool CanExpand => Value.CanExpand;

        public override DebugExpressionResult<ExecVariable> WithValue(ExecVariable value)
        {
            // The result counts as unchanged only when both the variable and its value compare
            // equal; either difference gives a modified copy.
            if (Value.Equals(value) && Value.EqualsValue(value))
            {
                IsModified = false;
                return this;
            }
            else
            {
                var modified = new DebugExpressionVariableResult(Expression, value);

                modified.IsModified = true;

                return modified;
            }
        }

        /// <summary>
        /// Each child variable gets an expression built from its own id rather than from this
        /// result's expression.
        /// </summary>
        public override DebugExpressionResult<ExecVariable>[] Expand()
        {
            if (!Value.CanExpand)
            {
                return Array.Empty<DebugExpressionResult<ExecVariable>>();
            }

            return Value.Expand().Select(variable => new DebugExpressionVariableResult(variable)).ToArray();
        }
    }
}
