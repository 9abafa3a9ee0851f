/*
 * Finds the first platform directive in the first lines of a script and parses its text with
 * PlatformSpec.TryParse. A parsable spec yields a result tied to the code. An unparsable spec
 * yields the shared Invalid result. Blank text, or no directive within the line limit, yields
 * NotSpecified, which accepts any platform.
 */
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Text;
using System;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Finds PlatformSpec in code text
/// '// platform: Platform[.Version][/Arch]'
///  ex. '// platform: Rhino/8.0-RC2/x64 & Grasshopper/.*/x64
/// </summary>
public sealed class PlatformSpecifierByText : CodeSpecifierByText<PlatformSpecResult>
{
    /// <summary>
    /// Whitespace is required after the comment sign and again after the colon. The word 'platform'
    /// matches in any letter case.
    /// </summary>
    static readonly Regex s_platformSpecFinder = new( @"^(\/\/|#)\s+platform:\s+(?<spec>(.+))?$", RegexOptions.IgnoreCase );

    public PlatformSpecifierByText() : base(PlatformSpecResult.NotSpecified) { }

    public PlatformSpecifierByText(int maxLines) : base(PlatformSpecResult.NotSpecified, maxLines) { }

    protected override PlatformSpecResult Parse(ICode code)
    {
        if (code.Text is { } text && !string.IsNullOrWhiteSpace(text))
        {
            // read the source line by line until '// platform: ...'
            int lineNumber = TextPosition.Start.LineNumber;
            foreach (var line in text.ToLinesLazy())
            {
                if (lineNumber >= m_maxlines)
                {
                    break;
                }

                // ignore possible trailing CR/LF chars
                if ( s_platformSpecFinder.Match( line.TrimEnd() ) is { Success: true } match )
                {
                    string platformSpec = match.Groups["spec"].Value ?? string.Empty;
                    // Only the first directive counts. A bad spec ends the scan with Invalid
                    // instead of trying later lines.
                    return PlatformSpec.TryParse( platformSpec, out var spec )
                        ? new PlatformSpecResult( true, spec, code )
                        : PlatformSpecResult.Invalid;
                }

                lineNumber++;
            }
        }

        return PlatformSpecResult.NotSpecified;
    }
}
