/*
 * Reports language loading and status changes. The load-progress hooks do nothing unless a
 * subclass overrides them. Status changes are written through WriteLine as one line per change,
 * either a percentage or "Complete".
 */
using Rhino.Runtime.Code.Execution;
using System;

namespace Rhino.Runtime.Code.Languages
{
  using static FastArgumentChecks;

  public class LanguageQueryResponder : ProgressQueryResponder, ILanguageQueryResponder
  {
    #region ILanguageLoadProgressReporter

    public virtual void LoadProgressBegin()
    {
    }

    public virtual void LoadProgressChanged(LanguageLoadProgressReport report)
    {
    }

    public virtual void LoadProgressEnd()
    {
    }
    #endregion

    #region ILanguageStatusChangedReporter
    public virtual void StatusChanged(ILanguage language, ProgressChangedEventArgs args)
    {
      // The progress fraction is scaled to a whole percent, so 0.42 becomes 42. Values below 100
      // print right-aligned to three characters with the status message.
      int Progress_percent = Convert.ToInt32(language.Status.Progress.Value * 100);
      if (Progress_percent < 100)
        WriteLine($@"Initializing {language.Id.Name} {language.Id.Version}: {Progress_percent,3}% - {language.Status.Progress.Message}");
      else WriteLine($@"Initializing {language.Id.Name} {language.Id.Version}: Complete");
    }

    /// <summary>
    /// Override this to send the status lines somewhere other than the console.
    /// </summary>
    protected virtual void WriteLine(string text)
    {
      Console.WriteLine(text);
    }
    #endregion ILanguageStatusChangedReporter
  }
}
