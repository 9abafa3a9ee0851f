/*
 * One progress update with a fraction, a message and a verbose flag. The shared Complete instance
 * has value 1 and an empty message.
 */
namespace Rhino.Runtime.Code
{
    public class ProgressReport
    {
        public bool IsComplete { get; protected set; }

        public bool IsVerbose { get; protected set; }

        public float Value { get; protected set; }

        public string Message { get; protected set; } = string.Empty;

        protected ProgressReport(bool completed)
        {
            IsComplete = completed;
            // Value is still its default of 0 here, so ProgressReport(false) keeps value 0.
            Value = IsComplete ? 1f : Value;
        }

        public ProgressReport(float value, string message, bool verbose = false)
        {
            Value = value;
            Message = message;
            IsVerbose = verbose;
        }

        public static ProgressReport Complete { get; } = new ProgressReport(true);
    }
}
