/*
 * Tri-state outcome where m_success is true for success, false for failure and null for skipped,
 * with an exception kept for failures. Success, Failure and Skipped all read the nullable flag, so
 * a skipped result reports neither success nor failure. Equality and hashing compare only that
 * flag, never the exception.
 */
using System;

namespace Rhino.Runtime.Code
{
    public class Result<TException> : IEquatable<Result<TException>> where TException : Exception
    {
        protected bool? m_success;
        protected TException m_exception;

        public bool HasResult => m_success.HasValue;

        public bool Success
        {
            get => m_success.GetValueOrDefault();
        }

        public bool Failure
        {
            // GetValueOrDefault(true) makes a null flag count as not failed, so Skipped results
            // give false here.
            get => !m_success.GetValueOrDefault(true);
        }

        public bool Skipped
        {
            get => !m_success.HasValue;
        }

        protected Result() { }

        protected Result(bool? success)
        {
            m_success = success;
        }

        /// <summary>
        /// Failure is read after the chained constructor has stored success. A false flag with a
        /// null exception therefore throws, while success or skip accept null.
        /// </summary>
        protected Result(bool? success, TException exception) : this(success)
        {
            if (Failure && exception is null)
            {
                throw new ArgumentException("Exception can not be null on a failure", nameof(exception));
            }

            m_exception = exception;
        }

        protected Result(TException exception) : this(success: false, exception: exception) { }

        protected Result(Result<TException> result)
        {
            m_success = result.m_success;
            m_exception = result.m_exception;
        }

        /// <summary>
        /// Try to get the exception.
        /// </summary>
        /// <typeparam name="T">The exception type.</typeparam>
        public bool TryGetException<T>(out T exception) where T : TException
        {
            exception = default(T);
            if (TryGetException(out TException innerException))
            {
                // The stored exception must also be of type T, so a failure holding a different
                // exception type returns false.
                if (innerException is T typedException)
                {
                    exception = typedException;
                    return true;
                }
            }
            return false;
        }

        protected bool TryGetException(out TException exception)
        {
            exception = default(TException);
            if (m_success.HasValue && !m_success.Value)
            {
                exception = m_exception;
                return true;
            }
            return false;
        }

        public static bool operator !=(Result<TException> left, Result<TException> right)
        {
            return !(left == right);
        }

        public static bool operator ==(Result<TException> left, Result<TException> right)
        {
            if (left is null) { return right is null; }
            return left.Equals(right);
        }

        public virtual bool Equals(Result<TException> other)
        {
            if (other is null) { return false; }
            // Both the value and HasValue are compared because GetValueOrDefault maps null to
            // false. Without the second check, a skipped result and a failed one would compare
            // equal.
            return m_success.GetValueOrDefault() == other.m_success.GetValueOrDefault()
                && m_success.HasValue == other.m_success.HasValue;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) { return false; }
            if (object.ReferenceEquals(this, obj)) { return true; }
            return Equals(obj as Result<TException>);
        }

        public override int GetHashCode()
        {
            // Skipped results hash to 0 and others hash by their flag, which keeps hashing
            // consistent with Equals.
            return m_success.HasValue
                ? m_success.GetValueOrDefault().GetHashCode()
                : 0;
        }
    }
}
