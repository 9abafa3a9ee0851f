/*
 * Runs a Python script embedded as a resource in this assembly as a Rhino command, under a name
 * given at construction. RunCommand reads the resource text and uses its first line to pick an
 * engine. It is run either by a fresh script engine bound to the active document and command, or
 * by one Python 3 engine obtained from a plug-in object and shared in a static field by every
 * instance.
 */
using Rhino;
using Rhino.Commands;
using System;
using System.IO;
using System.Runtime.CompilerServices;

#pragma warning disable IDE1006 // Naming Styles

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  class PythonCommand : Command
  {
    readonly string m_english_name;
    readonly Guid m_id;
    readonly string m_resource_name;
    static readonly Guid s_ip_id = new Guid("c9cba87a-23ce-4f15-a918-97645c05cde7");
    static Rhino.Runtime.PythonScript _python3;

    public PythonCommand(string englishName, string resourceName)
    {
      m_english_name = englishName;
      // A new Guid per instance, so two instances with the same name still get different ids.
      m_id = Guid.NewGuid();
      m_resource_name = resourceName;
    }

    public override Guid Id
    {
      get { return m_id; }
    }
    
    public override string EnglishName
    {
      get { return m_english_name; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Reset script context to proper values
      var script = Rhino.Runtime.PythonScript.Create();
      script.ScriptContextDoc = doc;
      script.ScriptContextCommand = this;

      // Load script from embedded resource file
      Stream file = typeof(PythonTestCommand).Assembly.GetManifestResourceStream(m_resource_name);
      if (file == null)
        return Result.Failure;
      StreamReader sr = new StreamReader(file);
      var script_text = sr.ReadToEnd();
      sr.Close();

      // Text starting with this marker bypasses the engine created above, so the document and
      // command context set on it does not apply.
      if (script_text.StartsWith("#!python 3"))
      {
        if (!RunPython3Script(script_text))
          return Result.Failure;
        return Result.Success;
      }
      
      // Execute script
      if (!script.ExecuteScript(script_text))
        return Result.Failure;
      return Result.Success;

    }

    /// <summary>
    /// Creates the Python 3 engine on the first call only and caches it; if the plug-in object is
    /// unavailable the field stays null, false is returned and the next call tries again.
    /// </summary>
    static bool RunPython3Script(string s)
    {
      if (_python3 == null)
      {
        dynamic obj = RhinoApp.GetPlugInObject(s_ip_id);
        if (obj == null)
          return false;
        _python3 = (Rhino.Runtime.PythonScript)obj.CreatePython3Script();
      }
      return _python3?.ExecuteScript(s) == true;
    }
  }

  [CommandStyle(Style.Hidden | Style.ScriptRunner)]
  class PythonTestCommand : PythonCommand
  {
    public PythonTestCommand(string englishName, string resourceName) : base(englishName, resourceName)
    { }
  }
}
