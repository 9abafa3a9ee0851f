using System;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Alternative to asserting return values and handling exceptions, carrying a value along with the result.
  /// </summary>
  public class ResultValue<T> : Result
  {
    protected T m_value;

    /// <summary>
    /// Empty default result with no information.
    /// </summary>
    public static ResultValue<T> Ok { get; } = new ResultValue<T>(default, true, string.Empty);

    /// <summary>
    /// Successful result that can return extra description information (not dialog).
    /// </summary>
    /// <param name="value">Result of the operation</param>
    /// <param name="message">Extra description of the operation</param>
    public static ResultValue<T> Succeed(T value, string message) => new ResultValue<T>(value, true, message);

    /// <summary>
    /// Successful result preserving the state of another successful result.
    /// </summary>
    /// <param name="result">Successful result to preserve the value and message of</param>
    public static ResultValue<T> SucceedWith(ResultValue<T> result)
    {
      // Guards against turning a failure into a success; a skipped result passes this check.
      if (result.Failure)
        throw new Exception("Can not succeed with a failed result");

      return new ResultValue<T>(result);
    }

    /// <summary>
    /// Failed result that can return extra description information (not dialog).
    /// </summary>
    /// <param name="value">Result of element that was rejected, so the value was returned evaluated but not accepted</param>
    /// <param name="message">A failure message to understand the underlying error</param>
    public static ResultValue<T> Fail(T value, string message) => new ResultValue<T>(value, false, message);

    /// <summary>
    /// Failed result that can return extra description information (not dialog).
    /// </summary>
    /// <param name="value">Result of element that was rejected, so the value was returned evaluated but not accepted</param>
    /// <param name="message">A failure message to understand the underlying error</param>
    /// <param name="exception">Underlying .NET exception evident from the wrong input</param>
    public static ResultValue<T> Fail(T value, string message, Exception exception) => new ResultValue<T>(value, false, message, exception);

    /// <summary>
    /// Failed result preserving the state of another failed result.
    /// </summary>
    /// <param name="result">Failed result information to preserve</param>
    public static ResultValue<T> FailWith(ResultValue<T> result)
    {
      // Only an explicit success is rejected; a skipped result can be carried over as a failure
      // source.
      if (result.Success)
        throw new Exception("Can not fail with a successful result");

      return new ResultValue<T>(result);
    }

    /// <summary>
    /// Null success marks the operation as skipped, neither succeeded nor failed.
    /// </summary>
    public static ResultValue<T> Skip(string message) => new ResultValue<T>(default, default, message);

    /// <summary>
    /// The bool return lets callers write "return ReturnOk(v, out res);" inside a Try-style method;
    /// it is always true.
    /// </summary>
    public static bool ReturnOk(T value, out ResultValue<T> res)
    {
      res = new ResultValue<T>(value, true, string.Empty);
      return true;
    }

    /// <summary>
    /// Always returns false so a failing path can return and set the out result in one statement.
    /// </summary>
    public static bool ReturnFail(T value, string message, out ResultValue<T> res)
    {
      res = new ResultValue<T>(value, false, message);
      return false;
    }

    public static bool ReturnFail(T value, string message, out ResultValue<T> res, Exception exception)
    {
      res = new ResultValue<T>(value, false, message, exception);
      return false;
    }

    /// <summary>
    /// Creates a successful or failed result depending on <paramref name="result"/> and returns it.
    /// </summary>
    public static bool Return(T value, bool result, string message, out ResultValue<T> res)
    {
      // The message is discarded on success; only the failure branch keeps it.
      if (result)
        return ReturnOk(value, out res);
      else
        return ReturnFail(value, message, out res);
    }

    /// <summary>
    /// Creates a successful or failed result depending on <paramref name="result"/> and returns it.
    /// </summary>
    public static bool Return(T value, bool result, string message, out ResultValue<T> res, Exception exception)
    {
      // The exception is kept only on the failure branch.
      if (result)
        return ReturnOk(value, out res);
      else
        return ReturnFail(value, message, out res, exception);
    }

    /// <summary>
    /// Result of element, either the result of the operation or the element that was rejected.
    /// </summary>
    public T Value => m_value;

    /// <summary>
    /// Result that can return extra description information (not dialog) in the case of failure or otherwise.
    /// </summary>
    /// <param name="value">Value carried by the result</param>
    /// <param name="success">True, the operation was successful, otherwise used when skipping operations</param>
    /// <param name="message">A message to understand the underlying result</param>
    protected ResultValue(T value, bool? success, string message) : base(success, message)
    {
      m_value = value;
    }

    /// <summary>
    /// Result that can return extra description information (not dialog) in the case of failure or otherwise.
    /// </summary>
    /// <param name="value">Value carried by the result</param>
    /// <param name="success">True, the operation was successful, otherwise used when skipping operations</param>
    /// <param name="message">A failure message to understand the underlying error</param>
    /// <param name="exception">Underlying .NET exception evident from the wrong input</param>
    protected ResultValue(T value, bool? success, string message, Exception exception) : base(success, message, exception)
    {
      m_value = value;
    }

    /// <summary>
    /// Result carrying a value and preserving the state of another result.
    /// </summary>
    /// <param name="value">Value carried by the result</param>
    /// <param name="result">Any <see cref="Result"/> to preserve the success state or message</param>
    protected ResultValue(T value, Result result) : base(result)
    {
      m_value = value;
    }

    /// <summary>
    /// Result preserving the value and state of another result.
    /// </summary>
    /// <param name="result">Any <see cref="ResultValue{T}"/> to preserve the value, success state or message</param>
    protected ResultValue(ResultValue<T> result) : base(result)
    {
      m_value = result.Value;
    }

    /// <summary>
    /// Evaluates a method when the operation failed.
    /// </summary>
    /// <param name="action">Evaluation method that accepts a <see cref="ResultValue{T}"/></param>
    public void OnFail(Action<ResultValue<T>> action)
    {
      // Runs only on explicit failure; skipped and successful results do nothing.
      if (Failure)
        action(this);
    }

    /// <summary>
    /// Base equality must hold first; value equality then uses T.Equals, with two nulls counted as
    /// equal.
    /// </summary>
    public override bool Equals(Result<Exception> other)
    {
      if (!base.Equals(other))
        return false;

      if (other is ResultValue<T> resultValue)
        return m_value == null ? resultValue.m_value == null : m_value.Equals(resultValue.m_value);

      // When the other side is a plain Result or a ResultValue of a different T, only the base
      // state is compared.
      return true;
    }
  }
}
