/*
 * Base for typed debugger watch results, holding an expression, a non-null result of type TResult
 * and whether it can expand into child results. Derived types supply Expand, and the untyped
 * Expand hands on their array. Two results count as equal when both their expressions and their
 * results are equal.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Debugging
{
  public abstract class DebugExpressionResult<TDebugExpressionResult, TResult> : IDebugExpressionResult, IEquatable<IDebugExpressionResult>
  where TDebugExpressionResult : DebugExpressionResult<TDebugExpressionResult, TResult>
  {
    #region IDebugExpressionResult implimentaion
    public DebugExpression Expression { get; }
    object IDebugExpressionResult.Result => Result;
    public TResult Result { get; }
    public bool CanExpand { get; }
    public abstract TDebugExpressionResult[] Expand();
    IDebugExpressionResult[] IDebugExpressionResult.Expand()
    {
      // Array covariance hands on the derived array itself, with no copy.
      IDebugExpressionResult[] results = Expand();
      return results;
    }
    #endregion IDebugExpressionResult implimentaion

    protected DebugExpressionResult(DebugExpression expression, TResult result, bool canExpand)
    {
      if (expression == null) { throw new ArgumentNullException(nameof(expression)); }
      // Rejects a null result; value-type results, including their zero value, are accepted.
      if (result == null) { throw new ArgumentNullException(nameof(result)); }

      Expression = expression;
      Result = result;
      CanExpand = canExpand;
    }

    #region IEquatable
    public static bool operator ==(DebugExpressionResult<TDebugExpressionResult, TResult> left, DebugExpressionResult<TDebugExpressionResult, TResult> right)
    {
      // Handles a null left side without calling Equals on it, so two nulls compare equal.
      if (object.ReferenceEquals(left, null))
        return object.ReferenceEquals(right, null) ? true : false;

      return left.Equals(right);
    }

    public static bool operator !=(DebugExpressionResult<TDebugExpressionResult, TResult> left, DebugExpressionResult<TDebugExpressionResult, TResult> right) => !(left == right);

    public virtual bool Equals(IDebugExpressionResult other)
    {
      if (other == null) return false;
      if (other.Result == null) return false;

      if (Expression.Equals(other.Expression))
      { return Result.Equals(other.Result); }
      return false;
    }

    public override bool Equals(object obj)
    {
      if (obj == null) return false;
      // A shortcut for the same instance, before the field-by-field check.
      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as IDebugExpressionResult);
    }

    public override int GetHashCode()
    {
      // Uses only the expression, so equal results always share a hash, and results differing only
      // in value share a bucket.
      return Expression.GetHashCode();
    }
    #endregion IEquatable
  }
}
