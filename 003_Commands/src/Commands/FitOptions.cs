using Rhino;

namespace Commands.Commands
{
/// <summary>
/// A change the options form asks the fitting command to make.
/// </summary>
readonly struct FitRequest
{
  public FitRequest(FitControl control, bool toggle = false, int integer = 0)
  {
    Control = control;
    Toggle = toggle;
    Integer = integer;
  }

  public FitControl Control { get; }

  /// <summary>The new state of the control, for the ones that are on or off.</summary>
  public bool Toggle { get; }

  /// <summary>The new value, for a spin button.</summary>
  public int Integer { get; }
}

/// <summary>What a fitting command's options form takes, and what it reports.</summary>
sealed class FitOptions
{
  /// <summary>
  /// A null option is not offered by the command.
  /// </summary>
  public int? Degree { get; set; }
  public int MinimumDegree { get; set; }
  public bool? CreateBeziers { get; set; }
  public bool? MeetCurve { get; set; }
  public bool? PullFit { get; set; }
  public bool? DeleteInput { get; set; }
  public bool? ShowGrips { get; set; }
  public bool ShowDeviation { get; set; }

  public bool? EditKnots { get; set; }
  public bool? Midpoints { get; set; }
  public bool CanUndo { get; set; }
}
}
