/*
 * Pairs a display label with an Action callback and an enabled flag, all fixed at construction;
 * enabled defaults to true.
 */
using System;

namespace Commands.Commands.Audit3dmFile
{
    public class RevealAction
    {
        public string Label { get; }
        public Action Run { get; }
        public bool Enabled { get; }

        public RevealAction(string label, Action run, bool enabled = true)
        {
            Label = label;
            Run = run;
            Enabled = enabled;
        }
    }
}
