using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Change default python completion provider
    /// </summary>
    public class PythonLanguageSupportConfigs
    {
        /// <summary>
        /// Configuration for Completions
        /// </summary>
        public PythonLanguageSupportCompletionConfigs Completion { get; } = new PythonLanguageSupportCompletionConfigs();
    }

    /// <summary>
    /// Configuration for Python completions
    /// </summary>
    public class PythonLanguageSupportCompletionConfigs
    {
        /// <summary>
        /// Include private members (members begining with '_' or '__')
        /// </summary>
        public bool IncludePrivateMembers { get; set; }
        /// <summary>
        /// Modules to index during intellisense
        /// </summary>
        public ICollection<string> Modules { get; } = new HashSet<string>();
    }
}
