/*
 * Builds the Plug-ins page of the Options dialog and a command-line path that lists, saves, copies
 * or shows reports about installed plug-ins, and loads plug-ins by name or file. RunScript is the
 * command entry: its options lead to LoadPlugins, GeneratePluginInfo (command lists or file-type
 * lists) or ShowList (general details). The report text is assembled from Rhino.PlugIns.PlugIn
 * queries into a single string, which is then sent to the command history, a file, the clipboard
 * or a modal Eto dialog. The dialog's Copy and Save buttons read the text from the shared field
 * m_display_text, so ShowPopupDialog sets that field before the buttons can be clicked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.UI;

namespace Commands.UI
{
  public class PluginManagerPage : OptionsDialogPage
  {
    /// <summary>
    /// Created lazily by PageControl and reused on later reads, so OnApply reaches the same panel
    /// the dialog displays.
    /// </summary>
    private PluginManagerPanel m_page_control;

    public PluginManagerPage()
      : base("Plug-ins")
    {
    }

    private System.Drawing.Image m_page_image;
    /// <summary>
    /// Fetched once at 128×128 and cached; the ??= keeps later reads from looking the resource up
    /// again.
    /// </summary>
    public override System.Drawing.Image PageImage => m_page_image ??= Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet(Rhino.Resources.ResourceIds.MRPlugInSvg, new System.Drawing.Size(128, 128));

    public override string LocalPageTitle => Localization.LocalizeString("Plug-ins", typeof(PluginManagerPage).Assembly, 1286);

    public override object PageControl => m_page_control ??= new PluginManagerPanel();

    public override void OnHelp()
    {
      RhinoHelp.Show("options/plug-ins.htm");
    }

    public override bool OnApply()
    {
      // Apply succeeds at once when the page was never opened, because no panel exists yet to hold
      // edits.
      return m_page_control == null || m_page_control.OnApply();
    }

    public override Rhino.Commands.Result RunScript(RhinoDoc doc, RunMode mode)
    {
      // Options are numbered from 1 in the order they are added, which the switch below depends
      // on: Load=1, Commands=2, FileTypes=3, ShowList=4. Adding or reordering an option changes
      // those numbers.
      GetOption go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Choose plug-in option", 1017));
      go.AddOption(Localization.LocalizeCommandOptionName("Load", 2464));
      go.AddOption(Localization.LocalizeCommandOptionName("Commands", 2465));
      go.AddOption(Localization.LocalizeCommandOptionName("FileTypes", 2466));
      go.AddOption(Localization.LocalizeCommandOptionName("ShowList", 2488));
      // After each option's action finishes, the same prompt appears again. A result that is not
      // an option, such as Enter or Escape, is the only way out of the loop.
      while( true )
      {
        go.Get();
        if (go.Result() != GetResult.Option)
          return Rhino.Commands.Result.Cancel;
        switch( go.OptionIndex() )
        {
          case 1:
            LoadPlugins();
            break;
          case 2:
            // Commands and FileTypes share one prompt flow; the flag chooses which report builder
            // runs for the File, Clipboard and Dialog destinations.
            GeneratePluginInfo(false);
            break;
          case 3:
            GeneratePluginInfo(true);
            break;
          case 4:
            ShowList();
            break;
        }
      }
    }

    /// <summary>
    /// Text of the dialog currently shown; the Copy and Save handlers have no other way to reach
    /// it, so it must be set before the dialog opens.
    /// </summary>
    private string m_display_text = string.Empty;

    private void ShowPopupDialog(string displayText)
    {
      // Stored before ShowModal, because the modal call blocks while the button handlers read this
      // field.
      m_display_text = displayText;
      // Wrap is off so each report line stays on one row and the tab-indented fields stay aligned.
      Eto.Forms.TextArea textarea = new Eto.Forms.TextArea() { ReadOnly = true, Text = displayText, Wrap = false };
      Eto.Forms.Button btn_copy = new Eto.Forms.Button() { Text = Localization.LocalizeString("Copy All", 1406) };
      Eto.Forms.Button btn_save = new Eto.Forms.Button() { Text = Localization.LocalizeString("Save As...", 1407) };
      Eto.Forms.Button btn_close = new Eto.Forms.Button() { Text = Localization.LocalizeString("Close", 1408) };
      btn_copy.Click += Btn_copy_Click;
      btn_save.Click += Btn_save_Click;
      btn_close.Click += Btn_close_Click;
      var mini_dialog = new Eto.Forms.Dialog()
      {
        Title = Localization.LocalizeString("Plug-in Manager", 1409),
        MinimumSize = new Eto.Drawing.Size(500, 500),
        Padding = new Eto.Drawing.Padding(10),
        Resizable = true,
        Content = new Eto.Forms.TableLayout()
        {
          Spacing = new Eto.Drawing.Size(10, 10),
          Rows =
          {
            new Eto.Forms.TableRow(textarea) { ScaleHeight = true },
            new Eto.Forms.StackLayout()
            {
              Orientation = Eto.Forms.Orientation.Horizontal,
              HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Right,
              Spacing = 5,
              Items = { null, btn_copy, btn_save, btn_close }
            }
          }
        }
      };
      mini_dialog.ShowModal(RhinoEtoApp.MainWindow);
    }

    static void Btn_close_Click(object sender, EventArgs e)
    {
      // Walks up three parents: button to StackLayout, to the TableLayout that holds it, to the
      // Dialog built in ShowPopupDialog. If that nesting changes, the cast yields null and the
      // button stops closing the dialog.
      if ((sender as Eto.Forms.Button) != null && (((sender as Eto.Forms.Button).Parent.Parent.Parent) as Eto.Forms.Dialog) != null)
      {
        ((((sender as Eto.Forms.Button).Parent.Parent.Parent) as Eto.Forms.Dialog)).Close();
      }
    }

    void Btn_save_Click(object sender, EventArgs e)
    {
      BrowseSaveToDisk(m_display_text);
    }

    void Btn_copy_Click(object sender, EventArgs e)
    {
      // Assigning Text to an Eto Clipboard places the string on the system clipboard; the object
      // is not needed afterwards.
      var clipboard = new Eto.Forms.Clipboard() { Text = m_display_text };
    }

    private void ShowList()
    {
      // Built before prompting, so every destination receives the same snapshot of the plug-in
      // state.
      var plugin_info = GetGeneralPluginInfo();

      GetOption go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Text destination", 1410));
      go.SetDefaultString(Localization.LocalizeString("HistoryWindow", 1411));
      go.AddOption(Localization.LocalizeCommandOptionName("HistoryWindow", 2490));
      go.AddOption(Localization.LocalizeCommandOptionName("File", 2498));
      go.AddOption(Localization.LocalizeCommandOptionName("Clipboard", 2499));
      go.AddOption(Localization.LocalizeCommandOptionName("Dialog", 2500));
      // Enter with no choice is accepted and treated as the default destination below.
      go.AcceptNothing(true);
      go.Get();

      if (go.Result() == GetResult.Cancel)
        return;

      int idx = go.OptionIndex();
      // OptionIndex is -1 when the user pressed Enter without choosing, which maps to option 1,
      // the history window.
      if (go.OptionIndex() == -1)
        idx = 1;

      switch (idx)
      {
        case 1: //window
          RhinoApp.WriteLine(plugin_info);
          break;
        case 2: //file
          GetString gs = new GetString();
          gs.SetCommandPrompt(Localization.LocalizeString("Save file name", 1416));
          gs.AddOption(Localization.LocalizeCommandOptionName("Browse", 2501));
          // Each branch leaves the loop after a single pass, so the file name is asked for only
          // once. Choosing Browse switches to the save dialog.
          while (true)
          {
            gs.Get();
            if (gs.Result() != GetResult.String && gs.Result() != GetResult.Option)
              return;

            if (gs.Result() == GetResult.Option)
            {
              BrowseSaveToDisk(plugin_info);
              break;
            }
            // Only the parent directory is checked; File.CreateText in WritePluginInfoToDisk
            // creates the file or overwrites an existing one.
            if (Directory.Exists(Path.GetDirectoryName(gs.StringResult())))
            {
              WritePluginInfoToDisk(plugin_info, gs.StringResult());
              break;
            }
            else
            {
              var bad_path = gs.StringResult();
              RhinoApp.WriteLine(Localization.LocalizeString("Directory \"" + bad_path + "\" does not exist", 1418));
              break;
            }
          }
          break;
        case 3: //clipboard
          var clipboard = new Eto.Forms.Clipboard() { Text = plugin_info };
          break;
        case 4: //dialog
          ShowPopupDialog(plugin_info);
          break;
      }
    }

    private string PluginTypeString(Rhino.PlugIns.PlugInType pluginType)
    {
      // Maps only the seven listed plug-in types to labels; every other value, including combined
      // flag values, is shown as Unknown.
      switch (pluginType)
      {
        case Rhino.PlugIns.PlugInType.Digitizer:
          return Localization.LocalizeString("Digitizer", 1419);
        case Rhino.PlugIns.PlugInType.DisplayEngine:
          return Localization.LocalizeString("Display Engine", 1420);
        case Rhino.PlugIns.PlugInType.DisplayPipeline:
          return Localization.LocalizeString("Display Pipeline", 1421);
        case Rhino.PlugIns.PlugInType.FileExport:
          return Localization.LocalizeString("File Export", 1422);
        case Rhino.PlugIns.PlugInType.FileImport:
          return Localization.LocalizeString("File Import", 1423);
        case Rhino.PlugIns.PlugInType.Render:
          return Localization.LocalizeString("Render", 1424);
        case Rhino.PlugIns.PlugInType.Utility:
          return Localization.LocalizeString("Utility", 1425);
        default:
          return Localization.LocalizeString("Unknown", 1426);
      }
    }

    private string GetGeneralPluginInfo()
    {
      StringBuilder sb = new StringBuilder();
      sb.AppendLine("--------------------------------------------------------------------------");
      sb.AppendLine(Localization.LocalizeString("Currently loaded plug-ins", 1427));
      sb.AppendLine("--------------------------------------------------------------------------");

      // The dictionary is walked twice, loaded plug-ins first and unloaded ones second. For
      // example, with three installed plug-ins of which one is loaded, the first section has one
      // block and the second has two. GetPlugInInfo is called for each plug-in in both passes.
      Dictionary<Guid, string> plugins = Rhino.PlugIns.PlugIn.GetInstalledPlugIns();
      // List loaded plug-ins first
      foreach (KeyValuePair<Guid, string> kvp in plugins)
      {
        PlugInInfo info = Rhino.PlugIns.PlugIn.GetPlugInInfo(kvp.Key);
        if (!info.IsLoaded)
          continue;
        string pluginType = PluginTypeString(info.PlugInType);

        sb.AppendLine(Localization.LocalizeString("Plug-in: " + info.Name, 1428));
        sb.AppendLine(Localization.LocalizeString("Plug-in Type: " + pluginType, 1429));
        sb.AppendLine(Localization.LocalizeString("File: " + info.FileName, 1430));
        sb.AppendLine("\t" + info.Organization);
        sb.AppendLine("\t" + info.Address);
        sb.AppendLine("\t" + Localization.LocalizeString("Country: " + info.Country, 1431));
        sb.AppendLine("\t" + Localization.LocalizeString("Phone: " + info.Phone, 1432));
        sb.AppendLine("\t" + Localization.LocalizeString("Fax: " + info.Fax, 1433));
        sb.AppendLine("\t" + Localization.LocalizeString("On the web: " + info.WebSite, 1434));
        sb.AppendLine("\t" + Localization.LocalizeString("Email: " + info.Email, 1435));
      }
      sb.AppendLine("--------------------------------------------------------------------------");
      sb.AppendLine(Localization.LocalizeString("Registered, unloaded plug-ins", 1436));
      sb.AppendLine("--------------------------------------------------------------------------");
      // Same block layout as the loaded section, so a reader can compare entries from the two
      // lists line for line.
      foreach( KeyValuePair<Guid, string> kvp in plugins )
      {
        PlugInInfo info = Rhino.PlugIns.PlugIn.GetPlugInInfo(kvp.Key);
        if (info.IsLoaded)
          continue;
        string pluginType = PluginTypeString(info.PlugInType);

        sb.AppendLine(Localization.LocalizeString("Plug-in: " + info.Name, 1437));
        sb.AppendLine(Localization.LocalizeString("Plug-in Type: " + pluginType, 1438));
        sb.AppendLine(Localization.LocalizeString("File: " + info.FileName, 1439));
        sb.AppendLine("\t" + info.Organization);
        sb.AppendLine("\t" + info.Address);
        sb.AppendLine("\t" + Localization.LocalizeString("Country: " + info.Country, 1440));
        sb.AppendLine("\t" + Localization.LocalizeString("Phone: " + info.Phone, 1441));
        sb.AppendLine("\t" + Localization.LocalizeString("Fax: " + info.Fax, 1442));
        sb.AppendLine("\t" + Localization.LocalizeString("On the web: " + info.WebSite, 1443));
        sb.AppendLine("\t" + Localization.LocalizeString("Email: " + info.Email, 1444));
      }
      return sb.ToString();
    }

    private void GeneratePluginInfo(bool filetypes)
    {
      GetString gs = new GetString();
      // Empty input is allowed; an empty StringResult makes the builders list every installed
      // plug-in.
      gs.SetCommandPrompt(Localization.LocalizeString("Plug-in name or ID. Press Enter for all:", 1445));
      gs.AcceptNothing(true);

      while (true)
      {
        gs.Get();

        GetOption go = new GetOption();
        go.SetCommandPrompt(Localization.LocalizeString("Text destination", 1446));
        go.SetDefaultString(Localization.LocalizeString("HistoryWindow", 1447));
        go.AddOption(Localization.LocalizeCommandOptionName("HistoryWindow", 2502));
        go.AddOption(Localization.LocalizeCommandOptionName("File", 2503));
        go.AddOption(Localization.LocalizeCommandOptionName("Clipboard", 2504));
        go.AddOption(Localization.LocalizeCommandOptionName("Dialog", 2505));
        go.AcceptNothing(true);
        go.Get();

        // The loop's remaining cases each return, so in practice the name prompt and the
        // destination prompt each run once per call.
        if (go.CommandResult() == Rhino.Commands.Result.Cancel)
          return;

        int idx = go.OptionIndex();
        // Enter with no destination chosen defaults to 1, the history window, as in ShowList.
        if (go.OptionIndex() == -1)
          idx = 1;

        switch (idx)
        {
          case 1: //window
            // This branch builds the command list from GetPluginInfoAsString alone, whatever the
            // filetypes flag is.
            RhinoApp.WriteLine(GetPluginInfoAsString(gs.StringResult()));
            return;
          case 2: //file
            GetString gs2 = new GetString();
            gs2.SetCommandPrompt(Localization.LocalizeString("Save file name", 1452));
            gs2.AddOption(Localization.LocalizeCommandOptionName("Browse", 2506));
            while (true)
            {
              gs2.Get();
              if (gs2.Result() != GetResult.String && gs2.Result() != GetResult.Option)
                return;
              if (gs2.Result() == GetResult.Option)
              {
                // The report is built only after the destination and file name are known, so a
                // cancelled save never queries the plug-ins.
                BrowseSaveToDisk(!filetypes ? GetPluginInfoAsString(gs.StringResult()) : GetPluginInfoFileTypesAsString(gs.StringResult()));
                return;
              }
              else
              {
                // The same parent-directory check as in ShowList: a missing folder produces a
                // message and nothing is written.
                if (Directory.Exists(Path.GetDirectoryName(gs2.StringResult())))
                  WritePluginInfoToDisk(!filetypes ? GetPluginInfoAsString(gs.StringResult()) : GetPluginInfoFileTypesAsString(gs.StringResult()), gs2.StringResult());
                else
                {
                  var bad_path = gs2.StringResult();
                  RhinoApp.WriteLine(Localization.LocalizeString("Directory \"" + bad_path + "\" does not exist", 1454));
                }
                return;
              }
            }
          case 3: //clipboard
            if (!filetypes)
            {
              var clipboard = new Eto.Forms.Clipboard() { Text = GetPluginInfoAsString(gs.StringResult()) };
            }
            else
            {
              var clipboard = new Eto.Forms.Clipboard() { Text = GetPluginInfoFileTypesAsString(gs.StringResult()) };
            }
            return;
          case 4: //dialog
            ShowPopupDialog(!filetypes ? GetPluginInfoAsString(gs.StringResult()) : GetPluginInfoFileTypesAsString(gs.StringResult()));
            return;
        }

        if (gs.CommandResult() == Rhino.Commands.Result.Cancel)
          return;
      }
    }

    /// <summary>
    /// Shared by the popup's Save button and both File → Browse paths. Cancelling the dialog writes
    /// nothing.
    /// </summary>
    private void BrowseSaveToDisk(string displayText)
    {
      Eto.Forms.SaveFileDialog dlg = new Eto.Forms.SaveFileDialog();
      // The filter limits the list shown in the dialog; the chosen name is passed to
      // WritePluginInfoToDisk as the user typed it.
      dlg.Filters.Add(new Eto.Forms.FileFilter(Localization.LocalizeString("Text files (*.txt)", 1455), Localization.LocalizeString(".txt", 1456)));
      dlg.Title = Localization.LocalizeString("Save Text File", 1457);
      var result = dlg.ShowDialog(RhinoEtoApp.MainWindow);
      if (result != Eto.Forms.DialogResult.Ok)
        return;
      WritePluginInfoToDisk(displayText, dlg.FileName);
    }

    /// <summary>
    /// Turns user input into the set of plug-in ids for the file-type report. Empty input gives all
    /// installed plug-ins, a parseable Guid gives that plug-in, and any other text is matched as a
    /// name. When nothing matches, the result is an empty string rather than a report with only a
    /// header.
    /// </summary>
    private string GetPluginInfoFileTypesAsString(string userinput)
    {
      List<Guid> plugin_ids = new List<Guid>();
      string s = string.Empty;

      Dictionary<Guid, string> plugins = Rhino.PlugIns.PlugIn.GetInstalledPlugIns();
      if (string.IsNullOrEmpty(userinput))
      {
        foreach (KeyValuePair<Guid, string> kvp in plugins)
          plugin_ids.Add(kvp.Key);
        s = CreatePluginInfoFileTypesStrings(plugin_ids);
      }
      else
      {
        Guid pluginid;
        if (Guid.TryParse(userinput, out pluginid))
        {
          // FirstOrDefault returns a default pair when no key matches; comparing that Key to
          // Guid.Empty detects an id that is not installed.
          KeyValuePair<Guid, string> kvp = plugins.FirstOrDefault(c => c.Key == pluginid);
          if (kvp.Key == Guid.Empty)
            return s;
          plugin_ids.Add(kvp.Key);
          s = CreatePluginInfoFileTypesStrings(plugin_ids);
        }
        else
        {
          List<string> pluginnames = Rhino.PlugIns.PlugIn.GetInstalledPlugInNames().ToList();
          // The name is matched case-insensitively, so "myplugin" finds "MyPlugin". The exact
          // stored spelling from this list is then used for the case-sensitive lookup of the value
          // in the dictionary.
          int idx = pluginnames.FindIndex(c => c.Equals(userinput, StringComparison.OrdinalIgnoreCase));
          if (idx == -1)
            return s;
          KeyValuePair<Guid, string> kvp = plugins.FirstOrDefault(c => c.Value == pluginnames[idx]);
          plugin_ids.Add(kvp.Key);
          s = CreatePluginInfoFileTypesStrings(plugin_ids);
        }
      }
      return s;
    }

    /// <summary>
    /// Uses the same input resolution as GetPluginInfoFileTypesAsString (all plug-ins, a Guid, or a
    /// case-insensitive name) but feeds the ids to the command-list builder. Keep the two methods
    /// in step when changing how input is matched.
    /// </summary>
    private static string GetPluginInfoAsString(string userinput)
    {
      List<Guid> plugin_ids = new List<Guid>();
      string s = string.Empty;

      Dictionary<Guid, string> plugins = Rhino.PlugIns.PlugIn.GetInstalledPlugIns();
      if (string.IsNullOrEmpty(userinput))
      {
        plugin_ids.AddRange(plugins.Select(p => p.Key));
        s = CreatePluginInfoStrings(plugin_ids);
      }
      else
      {
        Guid pluginid;
        if (Guid.TryParse(userinput, out pluginid))
        {
          KeyValuePair<Guid, string> kvp = plugins.FirstOrDefault(c => c.Key == pluginid);
          if (kvp.Key == Guid.Empty)
            return s;
          plugin_ids.Add(kvp.Key);
          s = CreatePluginInfoStrings(plugin_ids);
        }
        else
        {
          List<string> pluginnames = Rhino.PlugIns.PlugIn.GetInstalledPlugInNames().ToList();
          int idx = pluginnames.FindIndex(c => c.Equals(userinput, StringComparison.OrdinalIgnoreCase));
          if (idx == -1)
            return s;
          KeyValuePair<Guid, string> kvp = plugins.FirstOrDefault(c => c.Value == pluginnames[idx]);
          plugin_ids.Add(kvp.Key);
          s = CreatePluginInfoStrings(plugin_ids);
        }
      }

      return s;
    }

    /// <summary>
    /// For each id it prints name, file and load state. Plug-ins that are not import/export
    /// plug-ins get a note instead of extensions, and import/export plug-ins with no descriptions
    /// get "No file types defined".
    /// </summary>
    private static string CreatePluginInfoFileTypesStrings(IEnumerable<Guid> pluginIds)
    {
      StringBuilder sb = new StringBuilder();
      sb.AppendLine("--------------------------------------------------------------------------");
      sb.AppendLine(Localization.LocalizeString("Plug-in file type list", 1458));
      sb.AppendLine("--------------------------------------------------------------------------");

      foreach (Guid id in pluginIds)
      {
        PlugInInfo pi = Rhino.PlugIns.PlugIn.GetPlugInInfo(id);
        sb.AppendLine(Localization.LocalizeString("Plug-in name: " + pi.Name, 1459));
        sb.AppendLine(Localization.LocalizeString("File: " + pi.FileName, 1460));
        sb.AppendLine(Localization.LocalizeString(string.Format("Loaded: {0}", pi.IsLoaded), 1461));
        // Only FileImport and FileExport plug-ins have their FileTypeDescriptions examined; every
        // other type stops at the note.
        if (pi.PlugInType != PlugInType.FileImport && pi.PlugInType != PlugInType.FileExport)
          sb.AppendLine(Localization.LocalizeString("Plug-in is not a file import/export plug-in", 1462));
        else
        {
          if (pi.FileTypeDescriptions.Any() == false)
            sb.AppendLine(Localization.LocalizeString("No file types defined", 1463));
          else
          {
            sb.AppendLine(Localization.LocalizeString("\tExtensions:", 1464));
            foreach (var s in pi.FileTypeDescriptions)
              sb.AppendLine("\t\t" + s);
          }
        }
      }

      return sb.ToString();
    }

    /// <summary>
    /// Lists each plug-in's command names, one per tab-indented line, under its name, file and load
    /// state. A plug-in with no commands shows only those three lines.
    /// </summary>
    private static string CreatePluginInfoStrings(IEnumerable<Guid> pluginIds)
    {
      StringBuilder sb = new StringBuilder();
      sb.AppendLine("--------------------------------------------------------------------------");
      sb.AppendLine(Localization.LocalizeString("Plug-in command list", 1465));
      sb.AppendLine("--------------------------------------------------------------------------");

      foreach (Guid id in pluginIds)
      {
        PlugInInfo pi = Rhino.PlugIns.PlugIn.GetPlugInInfo(id);
        sb.AppendLine(Localization.LocalizeString("Plug-in name: " + pi.Name, 1466));
        sb.AppendLine(Localization.LocalizeString("File: " + pi.FileName, 1467));
        sb.AppendLine(Localization.LocalizeString(string.Format("Loaded: {0}", pi.IsLoaded), 1468));

        foreach (string s in pi.CommandNames)
          sb.AppendLine("\t" + s);
      }

      return sb.ToString();
    }

    private static void WritePluginInfoToDisk(string plugininfo, string filename)
    {
      try
      {
        // File.CreateText replaces any existing file, and the using block closes the writer even
        // if Write throws.
        using (StreamWriter fs = File.CreateText(filename))
        {
          fs.Write(plugininfo);
        }
      }
      catch (Exception ex)
      {
        // Any write failure, such as a bad path or denied access, is reported in the command
        // history and not rethrown, so the calling prompt ends normally.
        RhinoApp.WriteLine(ex.Message);
      }
    }

    private void LoadPlugins()
    {
      GetString gs = new GetString();
      gs.SetCommandPrompt(Localization.LocalizeString("Plug-in name or ID", 1469));
      gs.AddOption(Localization.LocalizeCommandOptionName("FileName", 2507));
      // Keeps prompting so several plug-ins can be loaded in one run. The loop ends on Enter or
      // Escape, or when the nested file prompt or the browse dialog is cancelled.
      while (true)
      {
        gs.Get();
        if (gs.Result() != GetResult.String && gs.Result() != GetResult.Option)
          break;

        if (gs.Result() == GetResult.String)
          LoadPluginByName(gs.StringResult());

        // FileName opens a second prompt, where a typed path or the Browse option gives a file to
        // load.
        if (gs.Result() == GetResult.Option)
        {
          GetString gs2 = new GetString();
          gs2.SetCommandPrompt(Localization.LocalizeString("Plug-in file name", 1471));
          gs2.AddOption(Localization.LocalizeCommandOptionName("Browse", 2508));
          gs2.Get();

          if (gs2.Result() != GetResult.Option && gs2.Result() != GetResult.String)
            break;

          if (gs2.Result() == GetResult.String)
            LoadPluginByPath(gs2.StringResult());

          if (gs2.Result() == GetResult.Option)
          {
            var s = BrowseForPlugin();
            if (s == null)
              break;
            LoadPluginByPath(s);
          }
        }
      }
    }

    static void LoadPluginByPath(string path)
    {
      // An empty path returns silently. A path to a file that does not exist is reported with the
      // path in front of the message, and a failed load prints a generic error.
      string not_open = Localization.LocalizeString("not found, unable to open", 1473);
      if (path == string.Empty)
        return;
      string error_loading = Localization.LocalizeString("Error loading plug-in", 1474);
      if (!File.Exists(path))
      {
        RhinoApp.WriteLine(path + " " + not_open);
      }
      else
      {
        Guid guid;
        LoadPlugInResult result = Rhino.PlugIns.PlugIn.LoadPlugIn(path, out guid);
        // Only Success is silent; every other LoadPlugInResult value produces the error message.
        if (result == LoadPlugInResult.Success)
          return;
        RhinoApp.WriteLine(error_loading);
      }
    }

    static void LoadPluginByName(string name)
    {
      if (name == string.Empty)
        return;
      string error_loading = Localization.LocalizeString("Error loading plug-in", 1475);
      Dictionary<Guid, string> plugs = Rhino.PlugIns.PlugIn.GetInstalledPlugIns();
      // ContainsValue compares exactly, so the name must match an installed plug-in's stored name
      // including case. Unlike the report builders, it does not accept an id or other casing.
      if (!plugs.ContainsValue(name))
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Invalid plug-in or ID", 1476));
      }
      else
      {
        Guid id = plugs.FirstOrDefault(x => x.Value == name).Key;
        PlugInInfo info = Rhino.PlugIns.PlugIn.GetPlugInInfo(id);
        // An already loaded plug-in is skipped without a message.
        if (info.IsLoaded)
          return;
        bool lp;
        // The plug-in's load-protection flag is read and passed through to LoadPlugIn, so loading
        // here keeps that setting.
        info.IsLoadProtected(out lp);
        bool result = Rhino.PlugIns.PlugIn.LoadPlugIn(id, lp, true);
        if (result)
          return;
        RhinoApp.WriteLine(error_loading);
      }
    }

    static string BrowseForPlugin()
    {
      string path = RhinoGet.GetFileName(Rhino.Input.Custom.GetFileNameMode.MaciOSImport, string.Empty, Localization.LocalizeString("Load Plug-in", 1375), RhinoEtoApp.MainWindow);
      // An empty result from a cancelled file dialog is turned into null, which LoadPlugins checks
      // to stop its loop.
      return string.IsNullOrEmpty(path) ? null : path;
    }
  }
}
