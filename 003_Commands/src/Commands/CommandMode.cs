namespace Commands.Commands
{
  /// <summary>
  /// What the mesh face and edge tools do with what they find. The same enum as in
  /// RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one is built.
  /// </summary>
  public enum CommandMode
  {
    Extract,

    Collapse,

    SelectFaces,

    SelectEdges,

    Border,

    CopyFaces,

    CopyEdges
  }
}
