/*
 * A language library that stands in for another, which GetLibrary returns.
 */
using Rhino.Runtime.Code.Execution;
namespace Rhino.Runtime.Code.Languages;

public interface ILanguageLibraryProxy
    : ILanguageLibrary
{
    ILanguageLibrary GetLibrary();
}
