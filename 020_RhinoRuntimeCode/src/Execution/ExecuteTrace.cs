using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

#pragma warning disable SYSTM0003 // Argument out of range

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Represents an execution trace, such as traceback from a failure.
  /// </summary>
  public class ExecuteTrace : IEnumerable<ExecuteTraceLine>
  {
    #region Regex

    /// <summary>
    /// Matches the header line anywhere in a line, so it is kept as plain text before the exception
    /// pattern can claim it by its colon.
    /// </summary>
    protected static readonly Regex s_tracebackParser = new Regex(@"Traceback \(most recent call last\):");

    /// <summary>
    /// Both groups are greedy, so the split lands on the last ": " in the line; for "A: b: c" the
    /// type is "A: b" and the message is "c".
    /// </summary>
    protected static readonly Regex s_exceptionParser = new Regex(@"(?<type>.+): (?<message>.+)");

    /// <summary>
    /// Expects two leading spaces, as in an indented frame line; a line number that is not digits
    /// fails the match.
    /// </summary>
    protected static readonly Regex s_pyLineParser = new Regex(@"\s{2}File\s""(?<file>.+)"",\sline\s(?<line>\d+?),\sin\s(?<frame>.+)");

    #endregion

    #region Static methods

    public static bool TryParsePythonTrace(Code code, BuildKind buildKind, string traceback, out ExecuteTrace trace)
    {
      CodeReference reference = null;

      var uri = code.Uri ?? Storage.StorageExtensions.EmptyUri;
      var lines = new List<ExecuteTraceLine>();
      // Lines that match none of the patterns are dropped, so the trace holds only recognized
      // lines.
      var data = traceback.Trim().ToLines(true);
      foreach (var line in data)
      {
        if (s_tracebackParser.IsMatch(line))
        {
          lines.Add(ExecuteTraceLine.FromText(line));
          continue;
        }

        var m = s_exceptionParser.Match(line);
        if (m != null && m.Success)
        {
          var type = m.Groups["type"].Value;
          if (type != null)
          {
            var message = m.Groups["message"].Value;
            if (message != null)
            {
              lines.Add(ExecuteTraceLine.FromException(line, type, message));
              continue;
            }
          }
        }

        m = s_pyLineParser.Match(line);
        if (m != null && m.Success)
        {
          var frame = m.Groups["frame"].Value;
          if (frame != null)
          {
            var file = m.Groups["file"].Value;
            if (file != null)
            {
              var path = file.ToUri();
              if (path != null)
              {
                if (int.TryParse(m.Groups["line"].Value, out var number))
                {
                  // The reported line number refers to the built script and is mapped back to the
                  // user's text; lines that do not map are left out of the trace.
                  var position = code.Text.Transformers.ConvertPosition(buildKind, new TextPosition(number));
                  if (TextPosition.None != position)
                  {
                    var link = new CodeReference(path, position);
                    // Later frames overwrite earlier ones, so the reference ends up at the last
                    // link that points into this code, the one closest to the failure.
                    if (path.Equals(uri))
                    {
                      reference = link;
                    }
                    lines.Add(ExecuteTraceLine.FromSourceLink(line, frame, link));
                  }
                }
              }
            }
          }
        }
      }

      // Returns false when no line was recognized, so callers never receive a trace that is empty.
      if (lines.Count > 0)
      {
        trace = new ExecuteTrace(reference ?? CodeReference.Empty, lines);

        return true;
      }

      trace = null;
      return false;
    }

    #endregion

    /// <summary>
    /// Gets the number of trace lines.
    /// </summary>
    public int Count => m_stack.Count;

    /// <summary>
    /// Gets the reference point, such what caused the failure.
    /// </summary>
    public CodeReference Reference { get; }

    /// <summary>
    /// Gets the complete trace text.
    /// </summary>
    public string Text { get; }

    /// <summary>
    /// Internal stack of trace lines.
    /// </summary>
    protected readonly Stack<ExecuteTraceLine> m_stack = new Stack<ExecuteTraceLine>();

    private ExecuteTrace()
    {
      // Holds one empty line, so Empty reports a Count of 1, not 0.
      m_stack.Push(ExecuteTraceLine.Empty);

      Reference = CodeReference.Empty;
      Text = string.Empty;
    }

    /// <summary>
    /// Initializes a new read-only instance of the ExecuteTrace class using the supplied information.
    /// </summary>
    /// <param name="reference">Reference point that caused the failure.</param>
    /// <param name="lines">Ordered (oldest to newest) enumeration of trace lines.</param>
    public ExecuteTrace(CodeReference reference, IEnumerable<ExecuteTraceLine> lines)
    {
      // Pushing in reverse leaves the oldest line on top, so enumeration yields lines oldest to
      // newest, as given.
      foreach (var line in lines.Reverse())
      {
        m_stack.Push(line);
      }

      Reference = reference;

      // Computed once at construction; the stack is never changed afterwards, so the text stays in
      // step with the lines.
      Text = GetText();
    }

    protected string GetText()
    {
      var buffer = new StringBuilder();
      foreach (var line in m_stack)
      {
        buffer.AppendLine(line.Text);
      }
      return buffer.ToString();
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    public IEnumerator<ExecuteTraceLine> GetEnumerator()
    {
      return m_stack.GetEnumerator();
    }

    /// <summary>
    /// Returns an empty instance of code trace, holding a single empty line.
    /// </summary>
    public static ExecuteTrace Empty { get; } = new ExecuteTrace();
  }
}
