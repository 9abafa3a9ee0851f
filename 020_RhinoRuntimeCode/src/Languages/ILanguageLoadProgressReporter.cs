/*
 * Callback contract for language loading progress, with begin, change and end notifications.
 */
namespace Rhino.Runtime.Code.Languages
{
    public interface ILanguageLoadProgressReporter
    {
        void LoadProgressBegin();
        void LoadProgressChanged(LanguageLoadProgressReport report);
        void LoadProgressEnd();
    }
}
