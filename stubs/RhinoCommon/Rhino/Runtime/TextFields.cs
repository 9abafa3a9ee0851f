// Stand-in for the host's public text field functions: formulas are evaluated line by line.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime
{
  public static class TextFields
  {
    /// <summary>The formula with its text fields evaluated.</summary>
    public static bool TryFormat(string formula, RhinoDoc doc, out string result)
    {
      result = null;
      if (!TryParse(formula, doc, out var lines)) return false;
      result = string.Join(Environment.NewLine, lines);
      return true;
    }
    /// <summary>Evaluates the text fields of each line of the formula (document-level fields only).</summary>
    public static bool TryParse(string formula, RhinoDoc doc, out List<string> results)
    {
      results = null;
      if (formula == null) return false;
      results = formula.Replace("\r\n", "\n").Split('\n').Select(line => Rhino.TextFields.Evaluate(line, null, null)).ToList();
      return true;
    }
  }
}
