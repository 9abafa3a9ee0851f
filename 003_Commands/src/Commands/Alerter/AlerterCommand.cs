/*
 * Watches Rhino commands and, when a listed command runs for at least a set number of minutes,
 * plays a sound and/or runs stored scripts once Rhino goes idle. Options are read lazily from
 * plugin Settings and written straight back to them. The command list and the script list are each
 * stored as indexed keys plus a count. BeginCommand attaches an AlerterItem to the document's
 * RuntimeData. EndCommand checks the elapsed time against that item and records the document's
 * serial number. The Idle handler fires the alert only if that document is still the active one.
 * Running the command itself just opens the Alerter options page.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Alerter
{
  [CommandStyle( Style.ScriptRunner )]
  public class AlerterCommand : Command
  {
    static AlerterCommand _instance;
    /// <summary>
    /// Fills both lists from Settings at construction. Reading Enabled here also caches
    /// m_alerter_enabled, which the event handlers then test directly.
    /// </summary>
    public AlerterCommand()
    {
      _instance = this;
      FillCommandList();
      FillRunCommandList();
      if (Enabled)
        HookEvents();
    }

    ///<summary>The only instance of the Alerter command.</summary>
    public static AlerterCommand Instance
    {
      get { return _instance; }
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("Alerter"); }
    }

    /// <summary>
    /// Only the constructor and the Enabled setter call this, so the handlers are attached only
    /// while the alerter is enabled.
    /// </summary>
    void HookEvents()
    {
      Command.BeginCommand += BeginCommandHelper;
      Command.EndCommand += EndCommandHelper;
      RhinoApp.Idle += IdleHelper;
    }
    void UnhookEvents()
    {
      Command.BeginCommand -= BeginCommandHelper;
      Command.EndCommand -= EndCommandHelper;
      RhinoApp.Idle -= IdleHelper;
    }

    #region options stuff


    /// <summary>
    /// Serial number of the document whose long command just finished. EndCommandHelper sets it;
    /// IdleHelper and SoundAlert consume it and reset it to UnsetDocSerialNumber (0).
    /// </summary>
    uint m_rhino_doc_sn = UnsetDocSerialNumber;

    bool? m_alerter_enabled;
    /// <summary>
    /// Loaded lazily from the "alerter_enabled" setting, which defaults to false. Assigning writes
    /// the setting and attaches or detaches the event handlers.
    /// </summary>
    public bool Enabled
    {
      get
      {
        if (!m_alerter_enabled.HasValue)
        {
          m_alerter_enabled = Settings.GetBool("alerter_enabled", false);
        }
        return m_alerter_enabled.Value;
      }
      set
      {
        m_alerter_enabled = value;
        Settings.SetBool("alerter_enabled", value);

        if (value)
          HookEvents();
        else
          UnhookEvents();
      }
    }

    int? m_command_count;
    public int CommandCount
    {
      get
      {
        if (!m_command_count.HasValue)
        {
          m_command_count = Settings.GetInteger("command_count", 0);
        }
        return m_command_count.Value;
      }
      set
      {
        m_command_count = value;
        Settings.SetInteger("command_count", value);
      }
    }

    /// <summary>
    /// Cached watched names, rebuilt from the keys command_0 to command_{CommandCount-1}. Missing
    /// or blank entries are skipped, so the list can be shorter than CommandCount.
    /// </summary>
    List<string> m_command_list = new List<string>();
    void FillCommandList()
    {
      m_command_list.Clear();
      var cmdCount = CommandCount;
      if (cmdCount > 0)
      {
        for (int i = 0; i < cmdCount; i++)
        {
          var key = $"command_{i}";
          if (Settings.TryGetString(key, out var str) && !String.IsNullOrEmpty(str))
            m_command_list.Add(str);
        }
      }
    }
    /// <summary>
    /// Reading joins the names with newlines, reloading first if the cache is empty. Writing splits
    /// on CR and LF separately, so "Line\r\nCircle" gives the tokens "Line", "" and "Circle" and
    /// stores two keys with a count of 2. Keys left over from a longer earlier list stay in
    /// Settings but are ignored, because only CommandCount keys are read.
    /// </summary>
    public string CommandList
    {
      get
      {
        if (m_command_list.Count == 0)
          FillCommandList();
        var rc = "";
        foreach (var s in m_command_list)
          rc += s + Environment.NewLine;
        return rc;
      }
      set
      {
        CommandCount = 0;
        if (value.Length > 0)
        {
          var tokens = value.Split(new char[] { '\r', '\n' });
          int count = 0;
          foreach (var s in tokens)
          {
            if (!String.IsNullOrEmpty(s))
              Settings.SetString($"command_{count++}", s);
          }
          CommandCount = count;
          FillCommandList();
        }
        else
          m_command_list.Clear();
      }
    }

    /// <summary>
    /// Compares every listed name, case-insensitively, with both the English and the localized name
    /// of the command with this id.
    /// </summary>
    bool InCommandList(Guid id)
    {
      var english_name = Rhino.Commands.Command.LookupCommandName(id, false);
      var local_name = Rhino.Commands.Command.LookupCommandName(id, true);
      foreach (var s in m_command_list)
      {
        // make sure the specified command name doesn't contain and macro junk like _ or - at the beginning
        var name = s.Trim().TrimStart(new char[] { '_', '-' });
        if (String.Compare(name, english_name, StringComparison.OrdinalIgnoreCase) == 0
          || String.Compare(name, local_name, StringComparison.OrdinalIgnoreCase) == 0)
        {
          return true;
        }
      }
      return false;
    }

    int? m_alerter_time;
    /// <summary>
    /// Threshold in minutes. EndCommandHelper compares elapsed seconds with AlerterTime * 60, so a
    /// value of 0 alerts on every listed command.
    /// </summary>
    public int AlerterTime
    {
      get
      {
        if (!m_alerter_time.HasValue)
        {
          m_alerter_time = Settings.GetInteger("alerter_time", 0);
        }
        return m_alerter_time.Value;
      }
      set
      {
        m_alerter_time = value;
        Settings.SetInteger("alerter_time", value);
      }
    }

    bool? m_play_sound;
    public bool PlaySound
    {
      get
      {
        if (!m_play_sound.HasValue)
        {
          m_play_sound = Settings.GetBool("play_sound", false);
        }
        return m_play_sound.Value;
      }
      set
      {
        m_play_sound = value;
        Settings.SetBool("play_sound", value);
      }
    }


    string m_sound_file;
    public string SoundFileName
    {
      get
      {
        if (m_sound_file != null)
        {
          return m_sound_file;
        }
        m_sound_file = Settings.GetString("sound_file", "");
        return m_sound_file;
      }
      set
      {
        m_sound_file = value;
        Settings.SetString("sound_file", value);
      }
    }

    /// <summary>
    /// Plays the configured sound, then runs each stored script in order with echo on, and finally
    /// clears the pending document mark.
    /// </summary>
    void SoundAlert()
    {
      if (PlaySound)
      {
        Rhino.UI.Runtime.PlatformServiceProvider.Service.PlaySoundFile(SoundFileName);
      }
      if (RunCommands)
      {
        int count = m_run_list.Count;
        for( int i=0; i<count; i++ )
          RhinoApp.RunScript(m_run_list[i], true);
      }

      m_rhino_doc_sn = UnsetDocSerialNumber;
    }






    bool? m_run_commands;
    public bool RunCommands
    {
      get
      {
        if (!m_run_commands.HasValue)
        {
          m_run_commands = Settings.GetBool("run_commands", false);
        }
        return m_run_commands.Value;
      }
      set
      {
        m_run_commands = value;
        Settings.SetBool("run_commands", value);
      }
    }

    int? m_run_command_count;
    public int RunCommandCount
    {
      get
      {
        if (!m_run_command_count.HasValue)
        {
          m_run_command_count = Settings.GetInteger("run_count", 0);
        }
        return m_run_command_count.Value;
      }
      set
      {
        m_run_command_count = value;
        Settings.SetInteger("run_count", value);
      }
    }

    List<string> m_run_list = new List<string>();
    void FillRunCommandList()
    {
      m_run_list.Clear();
      var cmdCount = RunCommandCount;
      if (cmdCount > 0)
      {
        for (int i = 0; i < cmdCount; i++)
        {
          var key = $"run_{i}";
          if (Settings.TryGetString(key, out var str) && !String.IsNullOrEmpty(str))
            m_run_list.Add(str);
        }
      }
    }
    /// <summary>
    /// Uses the same storage scheme as CommandList, but with run_{i} keys and the run_count
    /// setting.
    /// </summary>
    public string RunCommandList
    {
      get
      {
        if (m_run_list.Count == 0)
          FillRunCommandList();
        var rc = "";
        foreach (var s in m_run_list)
          rc += s + Environment.NewLine;
        return rc;
      }
      set
      {
        RunCommandCount = 0;
        if (value.Length > 0)
        {
          var tokens = value.Split(new char[] { '\r', '\n' });
          int count = 0;
          foreach (var s in tokens)
          {
            if (!String.IsNullOrEmpty(s))
              Settings.SetString($"run_{count++}", s);
          }
          RunCommandCount = count;
          FillRunCommandList();
        }
        else
          m_run_list.Clear();
      }
    }

    #endregion

    /// <summary>
    /// Returns the document's existing item, or creates and stores one for commandName when none
    /// exists and addIfNotInDoc is true. Otherwise it returns null. Throws on a null document.
    /// </summary>
    AlerterItem AddAlerterItemToDocument(RhinoDoc doc, string commandName, bool addIfNotInDoc)
    {
      if (null == doc) throw new ArgumentNullException(nameof(doc));

      var alerter_item = doc.RuntimeData.TryGetValue<AlerterItem>(typeof(AlerterItem));
      if (null == alerter_item && addIfNotInDoc)
      {
        alerter_item = new AlerterItem(commandName);
        doc.RuntimeData[typeof(AlerterItem)] = alerter_item;
      }
      return alerter_item;
    }

    void RemoveAlerterItemFromDoc(RhinoDoc doc)
    {
      if (doc != null && doc.RuntimeData.ContainsKey(typeof(AlerterItem)))
        doc.RuntimeData.Remove(typeof(AlerterItem));
    }

    /// <summary>
    /// Timing starts only when no item is stored yet. While a watched command runs, nested commands
    /// that begin later cannot replace its start time.
    /// </summary>
    void BeginCommandHelper(object sender, CommandEventArgs args)
    {
      if (false == m_alerter_enabled)
        return;
      var alerter_item = args.Document.RuntimeData.TryGetValue<AlerterItem>(typeof(AlerterItem));
      if (alerter_item != null)
        return;
      if (false == InCommandList(args.CommandId))
        return;
      AddAlerterItemToDocument(args.Document, args.CommandEnglishName, true);
    }

    /// <summary>
    /// Only the end of the command named in the stored item counts. Example: with AlerterTime 5, a
    /// run of 320 s passes the 300 s check and marks the document. A matching end removes the item
    /// whether or not it passed the check.
    /// </summary>
    void EndCommandHelper(object sender, CommandEventArgs args)
    {
      if (false == m_alerter_enabled)
        return;
      var alerter_item = args.Document.RuntimeData.TryGetValue<AlerterItem>(typeof(AlerterItem));
      if (null == alerter_item)
        return;
      if (String.Compare(alerter_item.CommandName, args.CommandEnglishName, StringComparison.OrdinalIgnoreCase) == 0)
      {
        DateTime t = DateTime.Now;
        TimeSpan delta_t = t.Subtract(alerter_item.StartTime);
        if (delta_t.TotalSeconds >= AlerterTime * 60)
        {
          m_rhino_doc_sn = args.DocumentRuntimeSerialNumber;
        }
        RemoveAlerterItemFromDoc(args.Document);
      }
    }

    /// <summary>
    /// Runs on every idle: alerts only if the marked document is the active one, then clears the
    /// mark, so an unmatched mark is dropped.
    /// </summary>
    void IdleHelper(object sender, EventArgs e)
    {
      if (RhinoDoc.ActiveDoc != null && RhinoDoc.ActiveDoc.RuntimeSerialNumber == m_rhino_doc_sn)
      {
        SoundAlert();
      }
      m_rhino_doc_sn = UnsetDocSerialNumber;
    }
    static uint UnsetDocSerialNumber
    {
      get{ return 0; }
    }

    /// <summary>
    /// Interactive runs open the options dialog; scripted runs use the hyphenated command-line form
    /// of OptionsPage.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // no command needed because we interactive in the options dialog
      bool rc = false;
      if (mode == RunMode.Interactive)
        rc = RhinoApp.RunScript("!_OptionsPage _Alerter", false);
      else
        rc = RhinoApp.RunScript("!_-OptionsPage _Alerter", false);

      return rc ? Result.Success : Result.Failure;
    }
  }
}
