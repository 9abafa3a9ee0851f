/*
 * Looks through the first lines of a script for the first async directive and returns an
 * IsAsyncResult holding its value. Blank text, or no match within the line limit, gives the shared
 * NotSpecified instance.
 */
using Rhino.Runtime.Code.Text;
using System;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Finds whether or not a code is flagged async
/// </summary>
public sealed class IsAsyncSpecifierByText : CodeSpecifierByText<IsAsyncResult>
{
    /// <summary>
    /// The value must be true or false in any letter case, with nothing after it once trailing
    /// whitespace is trimmed, so 'async: yes' never matches.
    /// </summary>
    readonly Regex _asyncFinder = new(@"^(\/\/|#)\s+async:\s*(?<result>(true|false))$", RegexOptions.IgnoreCase);

    public IsAsyncSpecifierByText() : base(IsAsyncResult.NotSpecified) { }

    public IsAsyncSpecifierByText(int maxLines) : base(IsAsyncResult.NotSpecified, maxLines) { }

    protected override IsAsyncResult Parse(ICode code)
    {
        var text = code.Text;
        if (string.IsNullOrWhiteSpace(text))
        {
            // no async specified
            return IsAsyncResult.NotSpecified;
        }

        // read the source line by line until '// async: true/false'
        int lineNumber = TextPosition.Start.LineNumber;
        foreach (string line in text.ToLinesLazy())
        {
            if (lineNumber >= m_maxlines)
            {
                break;
            }

            // ignore possible trailing CR/LF chars
            if (_asyncFinder.Match(line.TrimEnd()) is { Success: true } match)
            {
                string asyncResult = match.Groups["result"].Value ?? string.Empty;
                bool isAsync = asyncResult.Equals("true", StringComparison.OrdinalIgnoreCase);
                // The scan returns at the first match, so later async lines are ignored. For
                // example, '// async: FALSE' gives found true and isAsync false.
                return new IsAsyncResult(true, isAsync, code);
            }

            lineNumber++;
        }

        return IsAsyncResult.NotSpecified;
    }
}
