// Stands in for the host's Python script engine (Rhino.Runtime.PythonScript): scripts run as Python 3 through the script runtime (assembly Rhino.Runtime.Code) when it can be loaded.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;

namespace Rhino.Runtime
{
  public abstract class PythonScript
  {
    /// <summary>
    /// A new script scope, or null when there is no Python engine (the script runtime or a CPython 3
    /// library is missing).
    /// </summary>
    public static PythonScript Create()
    {
      try
      {
        Assembly runtime = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == "Rhino.Runtime.Code")
                           ?? Assembly.Load("Rhino.Runtime.Code");
        Type rhinoCode = runtime.GetType("Rhino.Runtime.Code.RhinoCode", true);
        Type language = runtime.GetType("Rhino.Runtime.Code.Languages.Python.Python3Language", true);
        object registry = rhinoCode.GetProperty("Languages", BindingFlags.Public | BindingFlags.Static).GetValue(null);
        if (!(bool)language.GetMethod("Register", BindingFlags.Public | BindingFlags.Static).Invoke(null, new[] { registry }))
          return null;
        return new RuntimeCodeScript(runtime, rhinoCode);
      }
      catch (Exception)
      {
        return null;
      }
    }

    /// <summary>The document the script's context names (scriptcontext.doc).</summary>
    public object ScriptContextDoc { get; set; }
    /// <summary>The command the script runs for, if any.</summary>
    public Commands.Command ScriptContextCommand { get; set; }

    /// <summary>Runs the script in this scope; false when it does not compile or fails.</summary>
    public abstract bool ExecuteScript(string script);

    /// <summary>The value of a variable of the scope, or null.</summary>
    public abstract object GetVariable(string name);

    public abstract void SetVariable(string name, object value);

    /// <summary>
    /// A scope whose scripts run as "#! python 3" code of the script runtime: the variables set
    /// are the code's inputs, and every name a script mentions is read back after the run.
    /// </summary>
    sealed class RuntimeCodeScript : PythonScript
    {
      readonly Assembly m_runtime;
      readonly Type m_rhinoCode;
      readonly Dictionary<string, object> m_variables = new Dictionary<string, object>();

      public RuntimeCodeScript(Assembly runtime, Type rhinoCode)
      {
        m_runtime = runtime;
        m_rhinoCode = rhinoCode;
      }

      public override bool ExecuteScript(string script)
      {
        try
        {
          dynamic code = m_rhinoCode.GetMethod("CreateCode", new[] { typeof(string) }).Invoke(null, new object[] { "#! python 3\n" + script });
          Type contextType = m_runtime.GetType("Rhino.Runtime.Code.Execution.RunContext", true);
          dynamic context = Activator.CreateInstance(contextType, new object[] { "PythonScript", false, false });
          foreach (var pair in m_variables)
          {
            code.Inputs.Add(pair.Key);
            context.Inputs.Set(pair.Key, pair.Value);
          }
          var names = new HashSet<string>(Regex.Matches(script ?? string.Empty, @"[A-Za-z_]\w*").Cast<Match>().Select(m => m.Value));
          names.ExceptWith(m_variables.Keys);
          foreach (string name in names)
          {
            code.Outputs.Add(name);
            context.Outputs.Set(name);
          }
          code.Run(context);
          foreach (string name in names)
          {
            object value;
            try { value = context.Outputs.Get(name); }
            catch (KeyNotFoundException) { continue; } // a name the script did not assign
            if (value != null)
              m_variables[name] = value;
          }
          return true;
        }
        catch (Exception)
        {
          return false;
        }
      }

      public override object GetVariable(string name)
      {
        object value;
        return m_variables.TryGetValue(name, out value) ? value : null;
      }

      public override void SetVariable(string name, object value)
      {
        m_variables[name] = value;
      }
    }
  }
}
