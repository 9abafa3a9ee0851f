/*
 * Supplies shared helpers and a running result log for regression checks. The static helpers build
 * world-aligned box Breps and format integer lists or boolean outcomes as bracketed comma lists.
 * Rh74782CheckLog prints each check's result as it happens and summarizes the failures when Report
 * is called after the last Check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer.Bill
{
  /// <summary>
  /// Shared helpers for the RH-74782 regression checks.
  /// </summary>
  internal static class Rh74782
  {
    // Absolute tolerance for geometric comparisons (model units).
    internal const double Tol = 0.001;

    /// <summary>
    /// Each interval pair gives the box's extent along one world axis, so (0,2,0,1,0,1) yields a
    /// 2x1x1 box at the origin.
    /// </summary>
    internal static Brep MakeBox(double x0, double x1, double y0, double y1, double z0, double z1)
    {
      return Brep.CreateFromBox(new Box(
        Plane.WorldXY,
        new Interval(x0, x1),
        new Interval(y0, y1),
        new Interval(z0, z1)));
    }

    internal static string Show(IEnumerable<int> values)
    {
      return "[" + string.Join(",", values) + "]";
    }

    internal static string ShowOutcomes(IEnumerable<Rhino.Geometry.BrepBooleanResult> results)
    {
      return "[" + string.Join(",", results.Select(r => r.Outcome.ToString())) + "]";
    }
  }

  /// <summary>
  /// Accumulates check results and reports any failed checks at the end.
  /// </summary>
  internal class Rh74782CheckLog
  {
    private readonly List<string> m_failures = new List<string>();
    /// <summary>
    /// Counts passing and failing checks alike, so Report's total equals the number of Check calls.
    /// </summary>
    private int m_checks;

    internal void Check(string label, bool condition, string detail = null)
    {
      m_checks++;
      if (condition)
        RhinoApp.WriteLine("  PASS  " + label);
      else
      {
        m_failures.Add(label);
        // The detail is appended after the arrow only when it is non-empty.
        RhinoApp.WriteLine("  FAIL  " + label + (string.IsNullOrEmpty(detail) ? "" : "  <-- " + detail));
      }
    }

    internal void Report(string commandName)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine(new string('=', 62));
      if (m_failures.Count > 0)
      {
        RhinoApp.WriteLine("{0}: {1} of {2} checks FAILED:", commandName, m_failures.Count, m_checks);
        foreach (var f in m_failures)
          RhinoApp.WriteLine("  - " + f);
      }
      else
        RhinoApp.WriteLine("{0}: all {1} checks passed", commandName, m_checks);
      RhinoApp.WriteLine(new string('=', 62));
    }
  }
}
