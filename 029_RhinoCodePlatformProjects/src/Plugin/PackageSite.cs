namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Where a file goes in a plug-in package: beside the plug-ins, or in its libs or shared
  /// folder.
  /// </summary>
  public enum PackageSite
  {
    root,
    libs,
    shared,
  }
}
