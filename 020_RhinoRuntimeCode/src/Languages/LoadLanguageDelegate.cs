/*
 * Factory callback that produces a language instance for a given identity.
 */
namespace Rhino.Runtime.Code.Languages
{
    public delegate ILanguage LoadLanguageDelegate(LanguageIdentity identity);
}
