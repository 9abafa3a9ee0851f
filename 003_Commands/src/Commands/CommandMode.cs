namespace Commands.Commands
{
  /// <summary>
  /// What the mesh face and edge tools do with the faces they find: outline them (Border), take
  /// them out of the mesh (Extract), copy them (CopyFaces), move them out of the mesh (MoveFaces),
  /// collapse them (Collapse) or select them (SelectFaces).
  /// </summary>
  public enum CommandMode
  {
    Extract = 0,
    CopyFaces = 1,
    Border = 2,
    Collapse = 3,
    SelectFaces = 4,
    MoveFaces = 5
  }
}
