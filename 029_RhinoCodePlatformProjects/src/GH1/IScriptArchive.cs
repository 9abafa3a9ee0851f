using Rhino.Runtime.Code;

namespace RhinoCodePlatform.GH1
{
  /// <summary>
  /// A script a Grasshopper 1 component is made from.
  /// </summary>
  public interface IScriptArchive
  {
    string Title { get; }

    ICode Code { get; }
  }
}
