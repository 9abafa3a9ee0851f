using Rhino.Runtime.Code;

namespace RhinoCodePlatform.GH1
{
  /// <summary>
  /// A component script kept as the code it was read from.
  /// </summary>
  public sealed class ScriptArchive : IScriptArchive
  {
    public ScriptArchive(ICode code) => Code = code;

    public string Title => Code.Title;

    public ICode Code { get; }
  }
}
