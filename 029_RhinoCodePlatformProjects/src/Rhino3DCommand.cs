using System;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// A script of a project that becomes a command of the built plug-in, named after the script
  /// unless given a name.
  /// </summary>
  public class Rhino3DCommand : Rhino3DProjectCode
  {
    [DataConstructor]
    protected Rhino3DCommand() { }

    public Rhino3DCommand(ICode code) : base(code) { }

    public Rhino3DCommand(Rhino3DCommandKind kind, Uri uri) : base(uri)
    {
      Kind = kind;
      Title = System.IO.Path.GetFileNameWithoutExtension(Title);
    }

    public Rhino3DCommand(Rhino3DCommandKind kind, Uri uri, string name) : base(uri, name)
    {
      Kind = kind;
    }

    public Rhino3DCommandKind Kind { get; protected set; } = Rhino3DCommandKind.Normal;

    /// <summary>
    /// The command name typed in the host: the title, without characters a command name can
    /// not hold.
    /// </summary>
    public string CommandName => new string(Title.Where(char.IsLetterOrDigit).ToArray());

    /// <summary>
    /// The command as a build packs it: with its script text.
    /// </summary>
    public Rhino3DCommand CreateBuildCommand() => CreateBuildCopy<Rhino3DCommand>();

    public override void Read(IReader reader)
    {
      base.Read(reader);
      if (reader.TryReadEnum("kind", out Rhino3DCommandKind kind))
        Kind = kind;
    }

    public override void Write(IWriter writer)
    {
      base.Write(writer);
      if (Kind != Rhino3DCommandKind.Normal)
        writer.WriteEnum("kind", Kind);
    }
  }
}
