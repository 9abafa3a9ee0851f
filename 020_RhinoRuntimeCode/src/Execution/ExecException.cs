/*
 * Carries an error as three strings (identifier, message and description) so it can travel with an
 * execution frame. It is built either from explicit strings or from a caught .NET exception, and
 * instances compare by value.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public class ExecException : IEquatable<ExecException>
    {
        public static ExecException Empty { get; } = new();

        public string Id { get; protected set; } = string.Empty;
        public string Message { get; protected set; } = string.Empty;
        public string Description { get; protected set; } = string.Empty;

        #region Ctor

        protected ExecException()
        { }

        public ExecException(string name, string message, string description)
        {
            Id = name;
            Message = message;
            Description = description;
        }

        /// <summary>
        /// Takes the exception type's full name as Id and its stack trace as Description. Two
        /// captures therefore compare equal when type, message and trace all match.
        /// </summary>
        public ExecException(Exception exception)
        {
            Id = exception.GetType().FullName;
            Message = exception.Message;
            Description = exception.StackTrace;
        }

        #endregion

        public virtual bool Equals(ExecException other)
        {
            if (other is null)
                return false;

            return (
                Id == other.Id 
             && Message == other.Message
             && Description == other.Description);
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as ExecException);
        }

        /// <summary>
        /// Hashes only Id. Values that are equal under Equals share all three strings, so they also
        /// share this hash.
        /// </summary>
        public override int GetHashCode() => Id.GetHashCode();
    }
}
