/*
 * Progress status of a language, whose StatusChanged event passes the language and its progress
 * arguments.
 */
using System.ComponentModel;

namespace Rhino.Runtime.Code.Languages;

public delegate void LanguageStatusEventHandler(ILanguage language, ProgressChangedEventArgs args);

public interface ILanguageStatus :
    IProgressStatus
{
    event LanguageStatusEventHandler? StatusChanged;
}
