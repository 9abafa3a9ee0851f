/*
 * Scans the first lines of a script for flag directive comments and applies each one, in line
 * order, to a fresh ContextOptions. Names starting with '!' are unset and other names are set. The
 * result is marked as specified only when the options end up non-empty. Blank text returns the
 * shared NotSpecified instance.
 */
using Rhino.Runtime.Code.Text;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
///     Finds the flags set or unset on a code
/// </summary>
public sealed class FlagSpecifierByText : CodeSpecifierByText<FlagSpecResult>
{
    /// <summary>
    /// At least one whitespace character must follow the comment sign, so '//flag: x' does not
    /// match. Matching ignores case.
    /// </summary>
    readonly Regex _flagFinder = new(@"^(\/\/|#)\s+flag:\s*(?<flag>.+)$", RegexOptions.IgnoreCase);

    public FlagSpecifierByText() : base(FlagSpecResult.NotSpecified) { }

    public FlagSpecifierByText(int maxLines) : base(FlagSpecResult.NotSpecified, maxLines) { }

    protected override FlagSpecResult Parse(ICode code)
    {
        var flags = new ContextOptions();
        var text = code.Text;
        if (string.IsNullOrWhiteSpace(text)) {
            return FlagSpecResult.NotSpecified; // no flags specified
        }

        // read the source line by line looking for '// flag: ...'
        int lineNumber = TextPosition.Start.LineNumber;
        foreach (string line in text.ToLinesLazy())
        {
            // Lines at or beyond the base line limit are never read.
            if (lineNumber >= m_maxlines)
            {
                break;
            }

            // ignore possible trailing CR/LF chars
            if (_flagFinder.Match(line.TrimEnd()) is { Success: true } match)
            {
                string flag = match.Groups["flag"].Value;
                if (flag is not null && !string.IsNullOrWhiteSpace(flag))
                {
                    if (flag.StartsWith("!"))
                    {
                        flags.UnSet(flag);
                    }
                    else
                    {
                        flags.Set(flag);
                    }
                    
                }
            }
            lineNumber++;
        }

        return new FlagSpecResult(flags.Any(), flags);
    }
}
