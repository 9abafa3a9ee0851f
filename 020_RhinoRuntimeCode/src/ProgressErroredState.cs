/*
 * Completed progress state, with its value fixed at 1, that collects diagnostics. Its HashSet
 * drops duplicate entries.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code
{
    public class ProgressErroredState : ProgressState
    {
        public ICollection<Diagnostic> Diagnostics { get; } = new HashSet<Diagnostic>();

        public ProgressErroredState(string message) : base(1f, message) { }
    }
}
