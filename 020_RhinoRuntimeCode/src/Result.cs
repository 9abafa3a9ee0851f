/*
 * Non-generic result that adds a message to the tri-state outcome and is built through static
 * factories. Succeed and Ok give success, Fail gives failure, and Skip gives a null outcome.
 */
using System;
using System.Text;

namespace Rhino.Runtime.Code
{
    public class Result : Result<Exception>
    {
        public static Result Ok { get; } = new Result(success: true, message: string.Empty);

        public static Result Succeed(string message)
        {
            return new Result(success: true, message: message);
        }

        public static Result Fail(string message)
        {
            return new Result(success: false, message: message);
        }

        /// <summary>
        /// Unlike Fail(message), this overload goes through the base constructor that throws
        /// ArgumentException when the exception is null.
        /// </summary>
        public static Result Fail(string message, Exception exception)
        {
            return new Result(success: false, message: message, exception: exception);
        }

        /// <summary>
        /// The exception's own message becomes the result message.
        /// </summary>
        public static Result Fail(Exception exception)
        {
            return new Result(success: false, message: exception.Message, exception: exception);
        }

        /// <summary>
        /// A null success flag marks the result as skipped, so both Success and Failure read false.
        /// </summary>
        public static Result Skip(string message)
        {
            return new Result(success: null, message: message);
        }

        public static Result Skip()
        {
            return new Result(success: null, message: null);
        }

        public string Message { get; protected set; } = string.Empty;

        protected Result() { }

        protected Result(bool? success, string message) : base(success)
        {
            // A null message is stored as empty.
            Message = message ?? string.Empty;
        }

        protected Result(bool? success, string message, Exception exception) : base(success, exception)
        {
            Message = message ?? string.Empty;
        }

        protected Result(Result result) : base(result) { Message = result?.Message ?? string.Empty; }

        /// <summary>
        /// The message comes first. For a failure, a line break and the exception's stack trace
        /// follow.
        /// </summary>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder(Message);
            if (TryGetException(out Exception exception))
            {
                builder.AppendLine();
                builder.AppendLine(exception.StackTrace);
            }
            return builder.ToString();
        }
    }
}
