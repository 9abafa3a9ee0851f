// Stand-in for the CAD host's command base: the host finds subclasses by reflection.
using System;
using System.Runtime.InteropServices;

namespace Rhino.Commands
{
  public abstract class Command
  {
    protected Command() { }

    public abstract string EnglishName { get; }
    public virtual string LocalName { get { return EnglishName; } }

    public virtual Guid Id
    {
      get
      {
        var attr = (GuidAttribute)Attribute.GetCustomAttribute(GetType(), typeof(GuidAttribute));
        return attr == null ? Guid.Empty : new Guid(attr.Value);
      }
    }

    Rhino.PlugIns.PlugIn m_plugin;
    public Rhino.PlugIns.PlugIn PlugIn
    {
      get { return m_plugin; }
      internal set { m_plugin = value; value?.AddCommand(this); }
    }

    Rhino.PersistentSettings m_settings;
    /// <summary>The command's settings, kept for the session.</summary>
    public Rhino.PersistentSettings Settings
    {
      get { return m_settings ?? (m_settings = PlugIn != null ? PlugIn.Settings.AddChild(EnglishName) : new Rhino.PersistentSettings()); }
    }

    protected abstract Result RunCommand(RhinoDoc doc, RunMode mode);

    /// <summary>Called by the host to run the command.</summary>
    internal Result Run(RhinoDoc doc, RunMode mode)
    {
      s_running.Add(this);
      BeginCommand?.Invoke(this, new CommandEventArgs(this, doc, Result.Nothing));
      var rc = Result.Failure;
      try { rc = RunCommand(doc, mode); return rc; }
      finally
      {
        s_running.Remove(this);
        if (s_running.Count == 0)
        {
          foreach (var picked in Rhino.Input.Custom.GetObject.PostSelected) (picked.Document?.Objects.FindId(picked.Id) ?? picked).Select(false);
          Rhino.Input.Custom.GetObject.PostSelected.Clear();
        }
        EndCommand?.Invoke(this, new CommandEventArgs(this, doc, rc));
      }
    }

    static readonly System.Collections.Generic.List<Command> s_running = new System.Collections.Generic.List<Command>();
    /// <summary>True while a command runs.</summary>
    public static bool InCommand() { return s_running.Count > 0; }
    /// <summary>Ids of the running commands, outermost first.</summary>
    public static Guid[] GetCommandStack() { return s_running.ConvertAll(c => c.Id).ToArray(); }
    public static bool InScriptRunnerCommand() { return false; }
    public static event EventHandler<CommandEventArgs> BeginCommand;
    public static event EventHandler<CommandEventArgs> EndCommand;
    public static event EventHandler<UndoRedoEventArgs> UndoRedo;
    /// <summary>The URL of the command's help page.</summary>
    protected virtual string CommandContextHelpUrl => null;
    /// <summary>Shows the help page of the command with the id.</summary>
    public static void DisplayHelp(Guid commandId) { UI.RhinoHelp.Show("command:" + commandId.ToString("D")); }
  }
}
