/*
 * Plain progress state holding a value and a message, with a null message stored as empty.
 */
namespace Rhino.Runtime.Code
{
    public class ProgressState : IProgressState
    {
        public float Value { get; } = -1f;
        public string Message { get; }

        public ProgressState(float progress, string message)
        {
            Value = progress;
            Message = message ?? string.Empty;
        }
    }
}
