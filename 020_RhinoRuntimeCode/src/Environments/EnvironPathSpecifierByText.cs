/*
 * Reads the first lines of a code source and gathers each path declared on an "env:" comment line
 * into an EnvironPathsResult. Parse is the override that the CodeSpecifierByText base calls. The
 * paths are deduplicated first by the HashSet and then again by the result.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// <see cref="ICodeSpecifier"/> that specifies the process environment path entries using source
    /// code text lines.
    /// </summary>
    /// 
    public class EnvironPathSpecifierByText
    : CodeSpecifierByText<EnvironPathsResult>
    {
        public EnvironPathSpecifierByText()
        : base(EnvironPathsResult.Empty)
        {
        }

        /// <summary>
        /// Create <see cref="ICodeSpecifier"/> that parses only the <paramref name="maxLines"/> amount of lines
        /// from a code source break if it encounters a parse result.
        /// </summary>
        public EnvironPathSpecifierByText(int maxLines)
        : base(EnvironPathsResult.Empty, maxLines)
        {
        }

        /// <inheritdoc />
        protected override EnvironPathsResult Parse(ICode code)
        {
            var paths = new HashSet<string>();
            var text = code.Text;
            if (!string.IsNullOrWhiteSpace(text))
            {
                int i = 1;
                foreach (var line in text.ToLinesLazy())
                {
                    if (i >= m_maxlines)
                    {
                        break;
                    }

                    // A match does not stop the loop, so every declaring line within the limit is
                    // collected; "# env: /opt/lib" yields "/opt/lib", with any trailing spaces
                    // kept.
                    var parseMatch = s_siteParser.Match(line);
                    if (parseMatch.Success)
                    {
                        var path = parseMatch.Groups["path"].Value;
                        paths.Add(path);
                    }

                    i += 1;
                }
            }

            return new EnvironPathsResult(code, paths);
        }

        private static readonly Regex s_siteParser = new Regex(@"^(\/\/|#)\s*env: (?<path>.+)");
    }

    public sealed class EnvironPathsResult
    : CodeSpecifierResult
    {
        private EnvironPathsResult()
        : base(false)
        {
        }

        public EnvironPathsResult(ICode code, IEnumerable<string> searchPaths)
        : base(false, code)
        {
            SearchPaths = searchPaths.Distinct();
        }

        /// <summary>
        /// Built by the private constructor, so it has no code and keeps the empty SearchPaths
        /// initializer.
        /// </summary>
        public static EnvironPathsResult Empty { get; } = new EnvironPathsResult();

        public IEnumerable<string> SearchPaths { get; } = Enumerable.Empty<string>();
    }
}
