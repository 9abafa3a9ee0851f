/*
 * Immutable outcome of a process run: an exit code plus output and error text. Both texts stay
 * empty unless the three-argument constructor is used, and OK carries exit code zero.
 */
namespace Rhino.Runtime.Code
{
    public sealed class ProcessResult
    {
        public static ProcessResult OK { get; } = new ProcessResult(0);

        public int ExitCode { get; }

        public string Output { get; } = string.Empty;

        public string Error { get; } = string.Empty;

        public ProcessResult(int exitCode)
        {
            ExitCode = exitCode;
        }

        public ProcessResult(int exitCode, string output, string error)
            : this(exitCode)
        {
            Output = output;
            Error = error;
        }
    }
}
