/*
 * TemplateLibrary holds TemplateScript items bound to one language spec: its base Uri is derived
 * from the spec's taxon, added templates are stamped with that spec, and listing returns only
 * codes whose spec matches. The spec is serialized under "language" after the base library data,
 * and omitted when it is Any.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

using ICode = Rhino.Runtime.Code.ICode;

namespace Rhino.Runtime.Code
{
  public sealed class TemplateLibrary : Library<TemplateScript>
  {
    /// <summary>
    /// Shared instance bound to LanguageSpec.Any.
    /// </summary>
    public static TemplateLibrary Empty { get; } = new TemplateLibrary();

    public LanguageSpec LanguageSpec { get; private set; } = LanguageSpec.Any;

    [DataConstructor]
    public TemplateLibrary()
      : this(LanguageSpec.Any)
    {
    }

    public TemplateLibrary(LanguageSpec spec)
      : base(new Uri($"{RhinoCode.Base}{spec.Taxon.ToUri()}templates"))
    {
      LanguageSpec = spec;
    }

    public void Add(string title, string text)
    {
      LockAndAdd(new TemplateScript(LanguageSpec, title, text));
    }

    public void Add(ICode code)
    {
      LockAndAdd(new TemplateScript(LanguageSpec, code));
    }

    protected override IEnumerable<TemplateScript> SafeGetCodes()
    {
      // Filtering happens when codes are listed, so stored codes whose spec does not match are
      // kept but not returned.
      return m_codes.Where(c => LanguageSpec.Matches(c.LanguageSpec));
    }

    public override void Read(IReader reader)
    {
      base.Read(reader);
      if (reader.TryRead<LanguageSpec>("language", out var language))
      {
        LanguageSpec = language;
      }
    }

    public override void Write(IWriter writer)
    {
      base.Write(writer);
      if (LanguageSpec != LanguageSpec.Any)
        writer.Write("language", LanguageSpec);
    }
  }
}
