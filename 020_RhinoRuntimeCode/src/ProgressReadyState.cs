/*
 * Completed, successful progress state with its value fixed at 1.
 */
namespace Rhino.Runtime.Code
{
    public class ProgressReadyState : ProgressState
    {
        public ProgressReadyState(string message) : base(1f, message) { }
    }
}
