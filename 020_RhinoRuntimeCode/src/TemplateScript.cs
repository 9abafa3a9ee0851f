/*
 * A source code used as a template: each CreateCode call yields a Code with a freshly generated
 * id, so Code instances made from one template never share an id. The constructors forward to
 * SourceCode.
 */
using System;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

using ICode = Rhino.Runtime.Code.ICode;

namespace Rhino.Runtime.Code
{
  public sealed class TemplateScript : SourceCode
  {
    public override Code CreateCode()
    {
      var code = base.CreateCode();
      // Replaces whatever id SourceCode assigned with a new one on every call.
      code.Id = Guid.NewGuid();
      return code;
    }

    /// <summary>
    /// Private parameterless constructor used only by the serializer.
    /// </summary>
    [DataConstructor]
    private TemplateScript()
    {
    }

    public TemplateScript(string title, string text)
      : base(title, text)
    {
    }

    public TemplateScript(LanguageSpec spec, string title, string text)
      : base(spec, title, text)
    {
    }

    public TemplateScript(LanguageSpec spec, ICode code)
      : base(spec, code)
    {
    }

    public TemplateScript(ICode code)
      : base(code)
    {
    }

  }
}
