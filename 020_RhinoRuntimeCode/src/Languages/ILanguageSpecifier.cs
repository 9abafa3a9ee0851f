/*
 * A storage filter that can also work out a code's language spec, reporting success as a bool.
 */
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages;

public interface ILanguageSpecifier
    :
    IStorageFilter
{
    bool Specify(ICode code, out LanguageSpec spec);
}
