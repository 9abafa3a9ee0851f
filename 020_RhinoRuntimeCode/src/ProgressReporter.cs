/*
 * Writes progress reports as console lines, skipping verbose reports unless the reporter itself is
 * verbose. Subclasses can redirect the output by overriding WriteLine.
 */
using System;

namespace Rhino.Runtime.Code
{
    public class ProgressReporter : IProgress<ProgressReport>
    {
        public bool IsVerbose { get; protected set; }

        public ProgressReporter(bool verbose = false)
        {
            IsVerbose = verbose;
        }

        public virtual void Report(ProgressReport report)
        {
            if (IsSuppressed(report))
                return;

            // Scales to a whole percent: 0.25 prints " 25% - message", while 0.996 rounds to 100
            // and prints the completion line.
            var pct = Convert.ToInt32(report.Value * 100f);
            if (pct < 100)
            {
                WriteLine($"{pct,3}% - {report.Message}");
                return;
            }

           WriteLine("100% - Complete");
        }

        protected bool IsSuppressed(ProgressReport report)
        {
            return !IsVerbose && report.IsVerbose;
        }

        protected virtual void WriteLine(string text)
        {
            Console.WriteLine(text);
        }
    }
}
