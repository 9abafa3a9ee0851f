/*
 * Shared helpers for a check command: a box-brep builder, formatters that print values as
 * bracketed comma lists, and a log that prints each check and tallies failures. Checks go through
 * Rh74782CheckLog.Check one at a time, and Report prints the summary once at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;

internal static class Rh74782
{
    /// <summary>
    /// Nothing in this class reads Tol.
    /// </summary>
    internal const double Tol = 0.001;

    internal static Brep MakeBox(double x0, double x1, double y0, double y1, double z0, double z1)
    {
        // MakeBox(0,2,0,1,0,1) gives a 2 by 1 by 1 box with one corner at the origin.
        Box box = new Box(Plane.WorldXY, new Interval(x0, x1), new Interval(y0, y1), new Interval(z0, z1));
        return Brep.CreateFromBox(box);
    }

    internal static string Show(IEnumerable<int> values)
    {
        // The values 1, 2, 3 print as [1,2,3], and an empty sequence prints as [].
        return "[" + string.Join(",", values) + "]";
    }

    internal static string ShowOutcomes(IEnumerable<BrepBooleanResult> results)
    {
        return "[" + string.Join(",", results.Select(r => r.Outcome.ToString())) + "]";
    }
}

internal class Rh74782CheckLog
{
    private readonly List<string> m_failures = new List<string>();
    private int m_checks;

    /// <summary>
    /// The detail text is printed only on failure and is left out of the summary.
    /// </summary>
    internal void Check(string label, bool condition, string detail = null)
    {
        m_checks++;
        if (condition)
        {
            RhinoApp.WriteLine("  PASS  " + label);
        }
        else
        {
            m_failures.Add(label);
            RhinoApp.WriteLine("  FAIL  " + label + (string.IsNullOrEmpty(detail) ? "" : "  <-- " + detail));
        }
    }

    /// <summary>
    /// Failed labels are listed in check order, once per failure, so a repeated label appears
    /// repeatedly.
    /// </summary>
    internal void Report(string commandName)
    {
        RhinoApp.WriteLine("");
        RhinoApp.WriteLine(new string('=', 62));
        if (m_failures.Count > 0)
        {
            RhinoApp.WriteLine("{0}: {1} of {2} checks FAILED:", commandName, m_failures.Count, m_checks);
            foreach (string f in m_failures)
                RhinoApp.WriteLine("  - " + f);
        }
        else
        {
            RhinoApp.WriteLine("{0}: all {1} checks passed", commandName, m_checks);
        }
        RhinoApp.WriteLine(new string('=', 62));
    }
}
