// Stand-in for the CAD host program: its plug-in loader and command table.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Host
{
  public class CommandRegistry
  {
    readonly Dictionary<string, Rhino.Commands.Command> m_commands =
      new Dictionary<string, Rhino.Commands.Command>(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, RMA.Rhino.MRhinoCommand> m_legacy =
      new Dictionary<string, RMA.Rhino.MRhinoCommand>(StringComparer.OrdinalIgnoreCase);

    public IEnumerable<string> CommandNames { get { return m_commands.Keys.Concat(m_legacy.Keys); } }

    public CommandRegistry()
    {
      Rhino.RhinoApp.ScriptRunner = RunScript;
    }

    /// <summary>
    /// Runs a macro from a command (one command line a line) as the command line reads it: each line's command takes
    /// its own items first, then the items typed ahead; those it leaves stay queued for the caller's prompts.
    /// A '!' cancels the running command: the items typed ahead for it are dropped and its next prompt reads Esc
    /// once the macro has run.
    /// </summary>
    bool RunScript(string script)
    {
      var ahead = Rhino.RhinoApp.TakeItems();
      bool ok = true, cancel = false;
      try
      {
        foreach (var line in script.Split('\n'))
        {
          var items = Rhino.RhinoApp.SplitItems(line);
          cancel |= TakeMarkers(items);
          if (cancel) ahead.Clear();
          if (items.Count == 0) continue;
          Rhino.RhinoApp.ClearItems();
          Rhino.RhinoApp.QueueItems(items.Skip(1).Select(Answer).Concat(ahead));
          var result = RunCommand(items[0]);
          ok &= result == "Success" || result == "Nothing";
          // what is left is the end of the typed-ahead items, or all of them after some of the line's own
          var left = Rhino.RhinoApp.TakeItems();
          if (left.Count < ahead.Count) ahead = left;
        }
      }
      finally
      {
        Rhino.RhinoApp.ClearItems();
        if (cancel) Rhino.RhinoApp.PostCancelEvent(0);
        else Rhino.RhinoApp.QueueItems(ahead);
      }
      return ok;
    }

    /// <summary>Takes the marks before a line's command off its items: '!' (cancel what runs first, true) and
    /// '_NoEcho' (which marks only).</summary>
    static bool TakeMarkers(List<string> items)
    {
      bool cancel = false;
      while (items.Count > 0)
      {
        if (items[0].StartsWith("!"))
        {
          cancel = true;
          items[0] = items[0].Substring(1);
          if (items[0].Length == 0) items.RemoveAt(0);
        }
        else if (string.Equals(items[0].TrimStart('_'), "NoEcho", StringComparison.OrdinalIgnoreCase)) items.RemoveAt(0);
        else break;
      }
      return cancel;
    }

    /// <summary>An answer as the prompts read it: '_' marks the English name, '_Enter' is Enter.</summary>
    static string Answer(string item)
    {
      if (item.Length < 2 || item[0] != '_') return item;
      item = item.Substring(1);
      return string.Equals(item, "Enter", StringComparison.OrdinalIgnoreCase) ? string.Empty : item;
    }

    /// <summary>Loads each assembly of the folder that is built against the host API or holds a plug-in class
    /// (one may reach the API only through its base class in another assembly).</summary>
    public void LoadFolder(string folder, TextWriter log)
    {
      var files = Directory.GetFiles(folder, "*.dll").Concat(Directory.GetFiles(folder, "*.rhp"))
        .Concat(Directory.GetFiles(folder, "*.gha")).OrderBy(f => f, StringComparer.Ordinal);
      foreach (var file in files)
      {
        var name = Path.GetFileNameWithoutExtension(file);
        if (name == "RhinoCommon" || name == "Rhino_DotNET" || name == "Host") continue;
        Assembly assembly;
        try
        {
          var refs = AssemblyName.GetAssemblyName(file);
          assembly = Assembly.LoadFrom(file);
          if (!assembly.GetReferencedAssemblies().Any(r => r.Name == "RhinoCommon" || r.Name == "Rhino_DotNET")
              && !ExportedTypes(assembly).Any(t => IsCreatable(t, typeof(Rhino.PlugIns.PlugIn)) || IsCreatable(t, typeof(RMA.Rhino.MRhinoPlugIn))))
            continue;
        }
        catch (Exception) { continue; }
        LoadAssembly(assembly, log);
      }
      log.WriteLine("{0} commands.", m_commands.Count + m_legacy.Count);
    }

    public void LoadAssembly(Assembly assembly, TextWriter log)
    {
      var types = ExportedTypes(assembly);
      Rhino.PlugIns.PlugIn plugin = null;
      // The plug-in's commands are made before it loads (it may look them up then), with the
      // dynamic ones it registers from CreateCommands.
      var created = new Dictionary<Rhino.Commands.Command, Type>();
      foreach (var type in types.Where(t => IsCreatable(t, typeof(Rhino.PlugIns.PlugIn))))
      {
        try
        {
          plugin = (Rhino.PlugIns.PlugIn)Activator.CreateInstance(type);
          // The commands made from here to the end of CreateCommands are the plug-in's from their constructors on.
          Rhino.PlugIns.PlugIn.MakingCommands = plugin;
          foreach (var commandType in types.Where(t => IsCreatable(t, typeof(Rhino.Commands.Command))))
          {
            try
            {
              var command = (Rhino.Commands.Command)Activator.CreateInstance(commandType);
              command.PlugIn = plugin;
              created.Add(command, commandType);
            }
            catch (Exception ex)
            {
              log.WriteLine("Command {0} failed to load: {1}", commandType.FullName, Inner(ex).Message);
            }
          }
          plugin.RunCreateCommands();
          Rhino.PlugIns.PlugIn.MakingCommands = null;
          foreach (var command in plugin.GetCommands().Where(c => !created.ContainsKey(c)))
            created.Add(command, command.GetType());
          string message = null;
          var rc = plugin.Load(ref message);
          log.WriteLine("Plug-in {0} ({1}): {2}", type.FullName, assembly.GetName().Name, rc);
          if (rc != Rhino.PlugIns.LoadReturnCode.Success)
          {
            if (!string.IsNullOrEmpty(message)) log.WriteLine(message);
            return;
          }
        }
        catch (Exception ex)
        {
          Rhino.PlugIns.PlugIn.MakingCommands = null;
          log.WriteLine("Plug-in {0} failed to load: {1}", type.FullName, Inner(ex).Message);
          return;
        }
      }
      foreach (var type in types.Where(t => IsCreatable(t, typeof(RMA.Rhino.MRhinoPlugIn))))
      {
        try
        {
          var legacy = (RMA.Rhino.MRhinoPlugIn)Activator.CreateInstance(type);
          int rc = legacy.OnLoadPlugIn();
          log.WriteLine("Plug-in {0} ({1}): {2}", type.FullName, assembly.GetName().Name, rc == 1 ? "Success" : "Failed");
          if (rc != 1) return;
        }
        catch (Exception ex)
        {
          log.WriteLine("Plug-in {0} failed to load: {1}", type.FullName, Inner(ex).Message);
          return;
        }
      }
      if (plugin != null)
      {
        foreach (var pair in created)
        {
          var command = pair.Key;
          if (!m_commands.ContainsKey(command.EnglishName) && !m_legacy.ContainsKey(command.EnglishName))
            m_commands.Add(command.EnglishName, command);
          else
            log.WriteLine("Command {0} ({1}) is registered already.", command.EnglishName, pair.Value.FullName);
        }
      }
      else foreach (var type in types.Where(t => IsCreatable(t, typeof(Rhino.Commands.Command))))
      {
        try
        {
          var command = (Rhino.Commands.Command)Activator.CreateInstance(type);
          command.PlugIn = plugin;
          if (!m_commands.ContainsKey(command.EnglishName) && !m_legacy.ContainsKey(command.EnglishName))
            m_commands.Add(command.EnglishName, command);
          else
            log.WriteLine("Command {0} ({1}) is registered already.", command.EnglishName, type.FullName);
        }
        catch (Exception ex)
        {
          log.WriteLine("Command {0} failed to load: {1}", type.FullName, Inner(ex).Message);
        }
      }
      foreach (var type in types.Where(t => IsCreatable(t, typeof(RMA.Rhino.MRhinoCommand))))
      {
        try
        {
          var command = (RMA.Rhino.MRhinoCommand)Activator.CreateInstance(type);
          var name = command.EnglishCommandName();
          if (!m_commands.ContainsKey(name) && !m_legacy.ContainsKey(name))
            m_legacy.Add(name, command);
          else
            log.WriteLine("Command {0} ({1}) is registered already.", name, type.FullName);
        }
        catch (Exception ex)
        {
          log.WriteLine("Command {0} failed to load: {1}", type.FullName, Inner(ex).Message);
        }
      }
    }

    /// <summary>Runs one typed line; false when the host is to end.</summary>
    public bool RunLine(string line)
    {
      var items = Rhino.RhinoApp.SplitItems(line);
      TakeMarkers(items);
      if (items.Count == 0) return true;
      var name = items[0];
      Rhino.RhinoApp.ClearItems();
      Rhino.RhinoApp.QueueItems(items.Skip(1).Select(Answer));
      if (string.Equals(name, "Exit", StringComparison.OrdinalIgnoreCase)) return false;
      RunCommand(name);
      // A command that called RhinoApp.Exit ends the host.
      if (Rhino.RhinoApp.ExitRequested) { Rhino.RhinoApp.ExitRequested = false; return false; }
      // A line typed at a prompt after '!' cancelled the command: it runs now.
      var next = Rhino.RhinoApp.LineAfterCancel;
      Rhino.RhinoApp.LineAfterCancel = null;
      return next == null || RunLine(next);
    }

    public string RunCommand(string typedName)
    {
      var name = typedName.TrimStart('_');
      bool scripted = name.StartsWith("-");
      name = name.TrimStart('-', '_');
      Rhino.Commands.Command command;
      RMA.Rhino.MRhinoCommand legacy;
      string result;
      try
      {
        if (m_commands.TryGetValue(name, out command))
          result = command.Run(Rhino.RhinoDoc.ActiveDoc, scripted ? Rhino.Commands.RunMode.Scripted : Rhino.Commands.RunMode.Interactive).ToString();
        else if (m_legacy.TryGetValue(name, out legacy))
        {
          var context = new RMA.Rhino.IRhinoCommandContext
          {
            m_style = scripted ? RMA.Rhino.IRhinoCommandContext.COMMAND_STYLE.script : RMA.Rhino.IRhinoCommandContext.COMMAND_STYLE.interactive,
            m_doc = new RMA.Rhino.MRhinoDoc(Rhino.RhinoDoc.ActiveDoc)
          };
          result = legacy.RunCommand(context).ToString();
        }
        else
        {
          Rhino.RhinoApp.WriteLine("Unknown command: {0}", typedName);
          return "UnknownCommand";
        }
      }
      catch (Exception ex)
      {
        Rhino.RhinoApp.WriteLine("Command {0} failed: {1}", name, Inner(ex));
        result = "Failure";
      }
      Rhino.RhinoApp.WriteLine("Command {0}: {1}", name, result);
      return result;
    }

    static Exception Inner(Exception ex)
    {
      while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
      return ex;
    }

    static bool IsCreatable(Type type, Type baseType)
    {
      return type.IsClass && !type.IsAbstract && baseType.IsAssignableFrom(type) && type.GetConstructor(Type.EmptyTypes) != null;
    }

    static Type[] ExportedTypes(Assembly assembly)
    {
      try { return assembly.GetTypes(); }
      catch (ReflectionTypeLoadException ex) { return ex.Types.Where(t => t != null).ToArray(); }
    }
  }
}
