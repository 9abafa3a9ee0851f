namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// How a command of a built plug-in shows in the host.
  /// </summary>
  public enum Rhino3DCommandKind
  {
    Normal,
    Hidden,
    Transparent,
    TransparentAndHidden,
  }
}
