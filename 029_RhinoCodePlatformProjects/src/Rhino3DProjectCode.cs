using System;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// A script of a Rhino3D project. Its concrete kind (command, component source) is written
  /// beside its data, so reading a project gives back the same kinds.
  /// </summary>
  [DataSerializer(typeof(Rhino3DProjectCodeSerializer))]
  public class Rhino3DProjectCode : ProjectCode
  {
    [DataConstructor]
    protected Rhino3DProjectCode() { }

    public Rhino3DProjectCode(ICode code) : base(code) { }

    public Rhino3DProjectCode(Uri uri) : base(uri) { }

    public Rhino3DProjectCode(Uri uri, string title) : base(uri, title) { }

    /// <summary>
    /// The language of the script; a project may pin it (legacy projects pin Python 2).
    /// </summary>
    public new LanguageSpec LanguageSpec
    {
      get => base.LanguageSpec;
      set => base.LanguageSpec = value;
    }

    /// <summary>
    /// True for a build copy: it carries the script's text, and a built plug-in runs that text.
    /// </summary>
    protected bool m_packed;

    public override ProjectCode Clone() => (ProjectCode)MemberwiseClone();

    public override Code CreateCode()
    {
      if (!m_packed)
        return base.CreateCode();

      // The language is found as for the script's storage: from its text and name, unless pinned.
      var spec = LanguageSpec;
      if (!m_hasSpec && RhinoCode.Languages.TryQuerySpec(this, out var querySpec))
        spec = querySpec;
      if (!RhinoCode.Languages.TryResolveLanguage(spec, out var language))
        throw new LanguageMissingException(this);
      var code = language.CreateCode(Id, Text);
      code.StorageTitlePrevails = false;
      code.Title = Title;
      return code;
    }

    public override void Relink(Uri uri)
    {
      Uri = uri ?? throw new ArgumentNullException(nameof(uri));
      m_read = false;
    }

    public override void Read(IReader reader)
    {
      base.Read(reader);
      if (reader.TryReadString("text", out string text))
      {
        Text = StorageCharData.StringFromBase64Chars(text);
        m_packed = m_read = true;
      }
    }

    public override void Write(IWriter writer)
    {
      base.Write(writer);
      if (m_packed)
        WriteText(writer, "text");
    }

    /// <summary>
    /// A copy that holds the script's text, read from its storage now: what a build packs.
    /// </summary>
    protected T CreateBuildCopy<T>() where T : Rhino3DProjectCode
    {
      var copy = (T)Clone();
      if (!copy.TryRead())
        throw new ProjectBuildException($"Can not read the script of \"{Title}\" ({Uri})");
      copy.m_packed = true;
      return copy;
    }
  }

  /// <summary>
  /// Writes the kind of a project code ("codeType") and creates that kind when reading.
  /// </summary>
  public sealed class Rhino3DProjectCodeSerializer : DataTypeSerializer
  {
    const string TYPE_KEY = "codeType";

    public override bool TryWriteType(IWriter writer, Type dataType)
    {
      writer.WriteString(TYPE_KEY, dataType.FullName);
      return true;
    }

    public override bool TryReadType(IReader reader, out Type dataType)
    {
      dataType = typeof(Rhino3DProjectCode);
      if (reader.TryReadString(TYPE_KEY, out string typeName))
        dataType = typeof(Rhino3DProjectCode).Assembly.GetType(typeName, false) ?? dataType;
      return typeof(Rhino3DProjectCode).IsAssignableFrom(dataType);
    }
  }
}
