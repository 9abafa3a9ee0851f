// Stand-in for the CAD host's command base: the host finds subclasses by reflection.
using System;
using System.Runtime.InteropServices;

namespace Rhino.Commands
{
  public abstract class Command
  {
    protected Command() { m_plugin = Rhino.PlugIns.PlugIn.MakingCommands; lock (s_all) s_all.Add(new WeakReference<Command>(this)); }
    /// <summary>True when a change of a result object's attributes also replays the command's history.</summary>
    protected bool HistoryReplayOnObjectAttributeChange { get; set; }
    static readonly System.Collections.Generic.List<WeakReference<Command>> s_all = new System.Collections.Generic.List<WeakReference<Command>>();
    /// <summary>The English (or local) name of the command with the id, or null when there is none.</summary>
    public static string LookupCommandName(Guid commandId, bool englishName)
    {
      lock (s_all)
        for (int i = s_all.Count - 1; i >= 0; i--)
          if (s_all[i].TryGetTarget(out var c) && c.Id == commandId) return englishName ? c.EnglishName : c.LocalName;
      return null;
    }

    public abstract string EnglishName { get; }
    public virtual string LocalName { get { return EnglishName; } }

    public virtual Guid Id
    {
      get
      {
        var attr = (GuidAttribute)Attribute.GetCustomAttribute(GetType(), typeof(GuidAttribute));
        if (attr != null) return new Guid(attr.Value);
        // Without a Guid attribute the id is made from the type's full name, so it is the same in every run.
        using (var md5 = System.Security.Cryptography.MD5.Create())
          return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(GetType().FullName ?? GetType().Name)));
      }
    }

    Rhino.PlugIns.PlugIn m_plugin;
    public Rhino.PlugIns.PlugIn PlugIn
    {
      get { return m_plugin; }
      internal set { m_plugin = value; value?.AddCommand(this); }
    }

    Rhino.PersistentSettings m_settings;
    /// <summary>The command's settings: its plug-in's child settings of its name (also when read in its constructor).</summary>
    public Rhino.PersistentSettings Settings
    {
      get { return m_settings ?? (m_settings = PlugIn != null ? PlugIn.Settings.AddChild(EnglishName) : new Rhino.PersistentSettings()); }
    }

    protected abstract Result RunCommand(RhinoDoc doc, RunMode mode);
    /// <summary>What the host does itself once the command's own part has run (selection commands select here).</summary>
    internal virtual Result AfterRunCommand(RhinoDoc doc, Result rc) { return rc; }
    /// <summary>The id of the command that ran last.</summary>
    public static Guid LastCommandId { get; private set; }

    /// <summary>Called by the host to run the command.</summary>
    internal Result Run(RhinoDoc doc, RunMode mode)
    {
      if (s_running.Count == 0) RhinoApp.UseCurrentThreadAsUiThread();
      s_running.Add(this);
      BeginCommand?.Invoke(this, new CommandEventArgs(this, doc, Result.Nothing));
      var rc = Result.Failure;
      try { rc = RunCommand(doc, mode); rc = AfterRunCommand(doc, rc); return rc; }
      finally
      {
        s_running.Remove(this);
        LastCommandId = Id;
        if (s_running.Count == 0)
        {
          foreach (var picked in Rhino.Input.Custom.GetObject.PostSelected) (picked.Document?.Objects.FindId(picked.Id) ?? picked).Select(false);
          Rhino.Input.Custom.GetObject.PostSelected.Clear();
          // Attribute edits the command left uncommitted are dropped.
          if (doc != null) foreach (var obj in doc.Objects) obj.m_edited_attributes = null;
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
    /// <summary>Rebuilds a result from its history record; commands that record history override it.</summary>
    protected virtual bool ReplayHistory(DocObjects.ReplayHistoryData replayData) { return false; }
    /// <summary>Called by the host when an input of the command's history record changed.</summary>
    internal bool Replay(DocObjects.ReplayHistoryData replayData) { return ReplayHistory(replayData); }
    /// <summary>Shows the help page of the command with the id.</summary>
    public static void DisplayHelp(Guid commandId) { UI.RhinoHelp.Show("command:" + commandId.ToString("D")); }
  }
}
