using System;
using System.Collections.Generic;
using System.Linq;

using Python.Runtime;

namespace Rhino.Runtime.Code.Languages.Python
{
  /// <summary>
  /// Editor support for Python 3 scripts: the members of what precedes a "." and the modules
  /// after "from"/"import", read from the values the script's imports and assignments give when
  /// the interpreter that runs the scripts runs them.
  /// </summary>
  public sealed class Python3Support : PythonLangugeSupport<Python3Code>
  {
    readonly Python3Language m_language;

    public Python3Support(Python3Language language) : base(new PythonLanguageSupportConfigs()) => m_language = language;

    public override SupportCapabilities Capabilities { get; } = SupportCapabilities.Completion;

    public override IEnumerable<CompletionInfo> Complete(SupportRequest request, Python3Code code, int position, CompleteOptions options)
    {
      string text = code.Text;
      if (GetCaretLocation(text, position, out char character) == CaretLocation.Code
        && TryEvaluteComplete(request, code, text, position, character, out var completions))
        return completions;
      return Enumerable.Empty<CompletionInfo>();
    }

    /// <summary>
    /// The attributes of a Python value (dir()), named by what each is.
    /// </summary>
    protected override IEnumerable<CompletionInfo> CompleteMembers(SupportRequest request, Python3Code code, object obj)
    {
      if (obj is not PyObject value)
        return base.CompleteMembers(request, code, obj);

      var infos = new List<CompletionInfo>();
      using (Py.GIL())
      {
        // A .NET namespace lists its types only once its names are loaded, as reading __all__ does.
        if (value.GetPythonType().Name == "ModuleObject")
          value.GetAttr("__all__").Dispose();
        foreach (PyObject name in value.Dir())
        {
          string member = name.ToString();
          if (!m_configs.Completion.IncludePrivateMembers && member[0] == PRIVATE)
            continue;

          using (var attr = value.GetAttr(member, PyObject.None))
            infos.Add(new CompletionInfo(member, ToKind(attr)));
        }
      }
      return infos;
    }

    static CompletionKind ToKind(PyObject attr)
    {
      if (PyType.IsType(attr))
        return CompletionKind.Class;
      if (attr.GetPythonType().Name == "module")
        return CompletionKind.Module;
      if (attr.IsCallable())
        return CompletionKind.Function;
      return CompletionKind.Variable;
    }

    /// <summary>
    /// Runs the text in a new scope and reads the token's value: the Python object itself, or
    /// converted to T. False when either fails.
    /// </summary>
    protected override bool TryEvaluate<T>(SupportRequest request, Python3Code code, string text, string token, out T value)
    {
      value = default;
      if (!TryEvaluate(text, token, out PyObject result))
        return false;

      using (Py.GIL())
        value = result is T same ? same : result.As<T>();
      return true;
    }

    protected override bool TryEvaluate<T>(SupportRequest request, Python3Code code, string text, string token, out IEnumerable<T> values)
    {
      values = null;
      if (!TryEvaluate(text, token, out PyObject result))
        return false;

      using (Py.GIL())
        values = PyList.AsList(result).Select(item => item.As<T>()).ToList();
      return true;
    }

    bool TryEvaluate(string text, string token, out PyObject result)
    {
      result = null;
      m_language.EnsureStarted();
      using (Py.GIL())
      using (var scope = Py.CreateScope())
      {
        try
        {
          scope.Exec(text);
          result = scope.Eval(token);
          return true;
        }
        catch (PythonException)
        {
          return false;
        }
      }
    }
  }
}
