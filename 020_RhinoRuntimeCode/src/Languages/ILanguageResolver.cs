/*
 * Declares the contract for picking, from an entry set, one entry that fits a language spec.
 */
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Languages
{
    public interface ILanguageResolver
    {
        bool TryResolve(LanguageSpec spec, LanguageRegistryEntrySet entries, out LanguageRegistryEntry entry);
    }
}
