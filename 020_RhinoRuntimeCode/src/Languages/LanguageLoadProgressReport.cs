/*
 * Describes one step of loading a language: its phase, the spec being loaded and a progress value.
 * Callers use the static factories, and ReportProgress derives the phase from the value. The
 * terminal factories always report a value of 1.
 */
namespace Rhino.Runtime.Code.Languages;

public class LanguageLoadProgressReport
{
  public static LanguageLoadProgressReport ReportProgress(LanguageSpec spec, float value)
    => new LanguageLoadProgressReport(GetPhase(value), spec, value);

  public static LanguageLoadProgressReport ReportLoadedAndRegistered(LanguageSpec spec)
    => new LanguageLoadProgressReport(LanguageLoadProgressPhase.LoadedAndRegistered, spec, 1f);

  public static LanguageLoadProgressReport ReportLoadAndRegisterErrored(LanguageSpec spec)
    => new LanguageLoadProgressReport(LanguageLoadProgressPhase.LoadedAndRegisterErrored, spec, 1f);

  public static LanguageLoadProgressReport ReportLoadErrored(LanguageSpec spec)
    => new LanguageLoadProgressReport(LanguageLoadProgressPhase.LoadErrored, spec, 1f);

  private static LanguageLoadProgressPhase GetPhase(float value)
  {
    // A value of 0 or below means AwaitingLoad and 1 or above means LoadedAndRegistered, so 0.5
    // maps to Loading.
    if (value <= 0f) return LanguageLoadProgressPhase.AwaitingLoad;
    else if (value >= 1f) return LanguageLoadProgressPhase.LoadedAndRegistered;
    return LanguageLoadProgressPhase.Loading;
  }

  public LanguageLoadProgressPhase Phase { get; }

  public LanguageSpec LanguageSpec { get; }

  public float Value { get; protected set; }

  /// <summary>
  /// The error phases also count as complete, because only AwaitingLoad and Loading mean work is
  /// still pending.
  /// </summary>
  public bool IsComplete => Phase is not (LanguageLoadProgressPhase.AwaitingLoad or LanguageLoadProgressPhase.Loading);

  public LanguageLoadProgressReport(
    LanguageLoadProgressPhase phase,
    LanguageSpec spec,
    float value)
  {
    Phase = phase;
    LanguageSpec = spec;
    Value = value;
  }
}
