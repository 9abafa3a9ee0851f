/*
 * Extends the load progress reporter with a callback that receives a language and its progress
 * change.
 */
using System.ComponentModel;

namespace Rhino.Runtime.Code.Languages
{
    public interface ILanguageStatusChangedReporter :
        ILanguageLoadProgressReporter
    {
        void StatusChanged(ILanguage language, ProgressChangedEventArgs args);
    }
}
