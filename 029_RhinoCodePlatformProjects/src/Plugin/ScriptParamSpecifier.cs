/*
 * Reads component parameters from comment lines near the top of a script, checking each trimmed
 * line against one pattern.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Text;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Finds the parameters a component script declares in its first lines, one a line:
  /// "// input: a" or "# output: c" (in the order they are written).
  /// </summary>
  public sealed class ScriptParamSpecifier : ParamSpecifierByText
  {
    /// <summary>
    /// The match is case-insensitive, and at least one space must follow the comment marker: "#
    /// Output: c" matches, "//input: a" does not. The name must be an identifier and must end the
    /// line.
    /// </summary>
    static readonly Regex s_paramFinder = new Regex(@"^(\/\/|#)\s+(?<kind>input|output):\s*(?<name>[A-Za-z_]\w*)$", RegexOptions.IgnoreCase);

    protected override ParamSpecResult Parse(ICode code)
    {
      string text = code.Text;
      // Empty or blank text declares nothing.
      if (string.IsNullOrWhiteSpace(text))
        return ParamSpecResult.NotSpecified;

      var inputs = new List<ParamSpec>();
      var outputs = new List<ParamSpec>();
      int lineNumber = TextPosition.Start.LineNumber;
      foreach (string line in text.ToLinesLazy())
      {
        // Only the first m_maxlines lines are read.
        if (lineNumber >= m_maxlines)
          break;
        lineNumber++;

        Match match = s_paramFinder.Match(line.Trim());
        if (!match.Success)
          continue;
        var spec = new ParamSpec(match.Groups["name"].Value);
        if (match.Groups["kind"].Value.Equals("input", System.StringComparison.OrdinalIgnoreCase))
          inputs.Add(spec);
        else
          outputs.Add(spec);
      }
      // Inputs and outputs each count as specified only when at least one line of that kind was
      // found.
      return new ParamSpecResult(inputs.Count > 0, outputs.Count > 0, inputs, outputs);
    }
  }
}
