using System;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// A library the editor browses (an assembly, a language module): a tree of paths
  /// (namespaces, types, groups) holding entries (members), filled as paths expand.
  /// </summary>
  public abstract class EditorLibrary
  {
    public static EditorLibrary FromAssembly(System.Reflection.Assembly assembly) => AssemblyEditorLibrary.FromAssembly(assembly);

    protected EditorLibrary() { }

    public string Name { get; protected set; } = string.Empty;
    public Uri Base { get; protected set; } = RhinoCode.Base;
    public Version Version { get; protected set; } = new Version(0, 0);

    /// <summary>
    /// Whether the library is of an older API kept for old scripts.
    /// </summary>
    public bool IsLegacy { get; protected set; }

    public abstract EditorLibraryPath GetRootPath();
    public abstract Task Expand(EditorLibraryPath path, CancellationToken token);
    public abstract Task Expand(EditorLibraryPath path, EditorLibraryFilter filter, CancellationToken token);
    public abstract Task Reduce(EditorLibraryPath path);

    public override string ToString() => $"{Name} {Version}";
  }
}
