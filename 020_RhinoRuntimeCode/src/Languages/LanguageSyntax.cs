using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// represents information about a language's syntac.
    /// </summary>
    public class LanguageSyntax
    {
        /// <summary>
        /// An ASCII letter or underscore, then ASCII letters, digits or underscores. "_x1" and "a2"
        /// pass; "2a", "a-b" and "" fail, and so do names with non-ASCII letters.
        /// </summary>
        private static readonly Regex s_varmatcher = new Regex("^[_a-zA-Z][_a-zA-Z0-9]*$", RegexOptions.Multiline);

        /// <summary>
        /// Gets an empty <see cref="LanguageSyntax"/>.
        /// </summary>
        public static LanguageSyntax None { get; } = new LanguageSyntax();

        /// <summary>
        /// A collection of all keywords
        /// of the language.
        /// </summary>
        public IEnumerable<string> Keywords { get; } = Enumerable.Empty<string>();

        /// <summary>
        /// Initializes an empty
        /// <see cref="LanguageSyntax"/> instance.
        /// </summary>
        public LanguageSyntax()
        {
        }

        /// <summary>
        /// Initializes a <see cref="LanguageSyntax"/> instance
        /// with the specified parameters.
        /// </summary>
        /// <param name="keywords">Keywords.</param>
        public LanguageSyntax(IEnumerable<string> keywords)
        {
            // The sequence is kept as given and enumerated on every check, so later changes to it
            // are seen. A null sequence makes every check throw ArgumentNullException from
            // Contains.
            Keywords = keywords;
        }

        /// <summary>
        /// Checks whether a given variable is a
        /// valid language identifier.
        /// </summary>
        /// <param name="name">Variable name.</param>
        /// <returns><see langword="false"/> if the variable is a keyword.</returns>
        public virtual bool IsValidParam(string name)
        {
            // Keywords are checked first, so a keyword that fits the pattern is still rejected. A
            // null name that is not in Keywords reaches Regex.Match, which throws
            // ArgumentNullException.
            if (Keywords.Contains(name))
            {
                return false;
            }

            return s_varmatcher.Match(name).Success;
        }

        /// <summary>
        /// Checks whether a given variable is a
        /// valid language identifier.
        /// </summary>
        /// <param name="name">Variable name.</param>
        /// <param name="type">Variable type.</param>
        /// <returns><see langword="false"/> if the variable is a keyword.</returns>
        public virtual bool IsValidParam(string name, System.Type type)
        {
            // This base implementation ignores type; overrides can use it to reject a name for a
            // given type.
            if (Keywords.Contains(name))
            {
                return false;
            }

            return s_varmatcher.Match(name).Success;
        }

        /// <summary>
        /// Checks whether a given variable is a
        /// valid language identifier.
        /// </summary>
        /// <param name="name">Variable name.</param>
        /// <param name="paramType">Type type.</param>
        /// <returns><see langword="false"/> if the variable is a keyword.</returns>
        public bool IsValidParam(string name, ParamType paramType)
        {
            // This overload is not virtual; it forwards to the virtual (string, Type) overload so
            // that overrides still apply.
            return IsValidParam(name, paramType.Type);
        }

        /// <summary>
        /// Checks whether a variable is a valid
        /// name and type for this language.
        /// </summary>
        /// <param name="param">Variable.</param>
        /// <returns><see langword="false"/> if the variable is a keyword.</returns>
        public bool IsValidParam(Param param)
        {
            // This overload is not virtual; it forwards Name and ValueType to the virtual (string,
            // Type) overload.
            return IsValidParam(param.Name, param.ValueType);
        }
    }
}
