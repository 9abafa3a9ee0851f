/*
 * Reads venv and env directive comments from the first lines of a script's text and returns them
 * in an EnvironSpecifierResult tied to that code. Only the last venv name is kept. Each distinct
 * env path is kept.
 */
using Rhino.Runtime.Code.Text;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Environments;

/// <summary>
/// Parses '// venv: NAME' and '// env: PATH' comments from text
/// </summary>
public class EnvironSpecifierByText : CodeSpecifierByText<EnvironSpecifierResult>, ICodeEnvironSpecifier
{
    /// <summary>
    /// The name is everything after 'venv: ' to the end of the line, so '# venv: site' yields
    /// 'site'. Exactly one space must follow the colon.
    /// </summary>
    private static readonly Regex s_venvParser = new Regex(@"^(\/\/|#)\s*venv: (?<name>.+)");
    /// <summary>
    /// The pattern needs 'env:' right after the comment sign and optional whitespace, so a venv
    /// line never matches here.
    /// </summary>
    private static readonly Regex s_pathParser = new Regex(@"^(\/\/|#)\s*env: (?<path>.+)");

    public EnvironSpecifierByText() : base(EnvironSpecifierResult.Empty) { }

    public EnvironSpecifierByText(int maxLines) : base(EnvironSpecifierResult.Empty, maxLines) { }

    protected override EnvironSpecifierResult Parse(ICode code)
    {
        string venvId = null;
        // Paths go into a set, so a path repeated on several lines is kept once.
        HashSet<string> searchPaths = new();

        var text = code.Text;
        if (string.IsNullOrWhiteSpace(text))
        {
            return new EnvironSpecifierResult( code, searchPaths );
        }
        
        // read the source line by line until '// env: ...'

        int lineNumber = TextPosition.Start.LineNumber;
        foreach (string line in text.ToLinesLazy())
        {
            // Scanning stops when the counter reaches the base limit, so directives below that
            // line are ignored.
            if (lineNumber >= m_maxlines)
            {
                break;
            }
                
            var match = s_venvParser.Match(line);
            if ( match.Success )
            {
                // A later venv line overwrites an earlier one.
                venvId = match.Groups[ "name" ].Value;
            }
            
            var pathMatch = s_pathParser.Match(line);
            if ( pathMatch.Success)
            {
                string path = pathMatch.Groups[ "path" ].Value;
                searchPaths.Add(path);
            }

            lineNumber++;
        }

        // The id-taking constructor throws on a blank id, so a missing or whitespace-only name
        // falls back to the paths-only result.
        return string.IsNullOrWhiteSpace( venvId )
            ? new EnvironSpecifierResult( code, searchPaths )
            : new EnvironSpecifierResult( code, venvId, searchPaths );
    }
}
