namespace RhinoCodeEditor;

/// <summary>
/// How an editor is started: as a window of its own, or embedded in a host's window (which then
/// owns it, so it cannot close itself).
/// </summary>
public sealed class RCEOptions
{
  public static RCEOptions Default => new RCEOptions();

  public bool Embedded { get; set; }

  public string Title { get; set; } = "Script Editor";
}
