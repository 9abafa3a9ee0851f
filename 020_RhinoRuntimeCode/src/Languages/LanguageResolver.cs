using Rhino.Runtime.Code.Languages;
using System.Linq;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// A stateful object that copiles a query for a <see cref="LanguageRegistryEntry"/> descrived by a specific 
    /// <see cref="LanguageSpec"/> against a registry, where both the registry and query are stateful.
    /// </summary>
    public abstract class LanguageResolver : ILanguageResolver
    {
        /// <summary>
        /// Implementations must set entry to null when returning false.
        /// </summary>
        public abstract bool TryResolve(LanguageSpec spec, LanguageRegistryEntrySet entries, out LanguageRegistryEntry entry);
    }
    /// <summary>
    /// Resolver that tries the exact spec first, then widens to the spec's major family.
    /// </summary>
    public class DefaultLanguageResolver : ILanguageResolver
    {
        /// <summary>
        /// Attempts to resolve a <see cref="LanguageRegistryEntry"/> from the provided <see cref="LanguageRegistryEntrySet"/>.
        /// The <paramref name="spec"/> may match several regisry entries, in which case:
        /// <list type="number">
        ///     <item>If the spec completely denotes the language, the closest matching language spec is returned, where closest 
        ///         is defined by <see cref="LanguageSpec.CompareTo(Registry.RegistrySpec?)"/>.</item>
        ///     <item>If the spec is simply a special language general language family spec, that is it specifies a taxon but
        ///         has empty (or "*" wildcard expressions for) its version fields, the latest language of the queried family is returned.</item>
        ///     <item>If the spec does not completely denote the language, but it does not specify a simple family spec, the language matching 
        ///         language spec with the most compatible version is given, then querying for the latest of that family.</item>
        /// </list>
        /// </summary>
        /// <param name="spec">The language specification.</param>
        /// <param name="entries">Language registry entries that the language specification will be queried against.</param>
        /// <param name="entry">The resolved <see cref="LanguageRegistryEntry"/>.</param>
        public virtual bool TryResolve(LanguageSpec spec, LanguageRegistryEntrySet entries, out LanguageRegistryEntry entry)
        {
            // LanguageSpec.Any is always rejected, so a wholly unspecified spec never resolves.
            entry = null;
            if (LanguageSpec.Any == spec)
                return false;
            else foreach (var comparingSpec in GetComparingSpecs(spec))
                {
                    // QueryLatest picks the highest version matching each comparing spec, so the
                    // first spec that yields any match wins.
                    var result = entries.QueryLatest(comparingSpec);
                    if (result is not null)
                    {
                        entry = result;
                        return true;
                    }
                }
            return false;
        }
        protected virtual IEnumerable<LanguageSpec> GetComparingSpecs(LanguageSpec spec)
        {
            // Exact spec first, so a full version request is preferred over its family.
            yield return spec;
            // Fallback to the same family and major, letting for example a request for 3.9 resolve
            // to the latest 3.x.
            yield return spec.LanguageFamilyMajorSpec;
        }
    }
}
