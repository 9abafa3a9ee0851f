/*
 * Docked panel for typing and running command macros, backed by one view model that every panel
 * instance shares through a static field. The text area's text and the enabled state of the Run
 * and Delete buttons are bound to that view model, while selection changes are copied into it by
 * an event handler. A run uses the selected text when it is non-blank and the whole text
 * otherwise, groups it in one undo record and passes it to the command line. The panel follows
 * theme changes only while loaded: it subscribes when loading completes and unsubscribes on
 * unload.
 */
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Runtime;

namespace Commands.Commands.MacroEditorCommand
{

  [Guid("52606b82-9bc4-493a-b2b4-d2073d995529")]
  public class MacroEditorPanel : Panel, IPanel, IHelp
  {
    static MacroEditorViewModel g_view_model;
    /// <summary>
    /// The view model is created on first use and kept in a static field, so a new panel instance
    /// shows the same macro text.
    /// </summary>
    static MacroEditorViewModel ViewModel => g_view_model ?? ( g_view_model = new MacroEditorViewModel() );

    readonly TextArea m_macro_text_area;
    public string HelpUrl => "information/rhinoscripting.htm";
    public static System.Guid PanelId => typeof(MacroEditorPanel).GUID;

    public MacroEditorPanel()
    {
      DataContext = ViewModel;

      var buttons = new RhinoButtonRow();

      var run = new ImageButton(ResourceIds.RunSvg, ResourceIds.RunGraySvg, Localization.LocalizeString("Run", 650));
      run.Click += (sender, e) => {
        // AsyncInvoke lets the click handler return before the macro runs on the UI thread.
        Application.Instance.AsyncInvoke(() => ViewModel.RunMacro());
      };
      run.BindDataContext(c => c.Enabled, (MacroEditorViewModel m) => m.RunEnabled);
      buttons.Items.Add(run);

      var delete = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Delete", 651));
      delete.Click += (sender, e) => ViewModel.ClearMacro();
      delete.BindDataContext(c => c.Enabled, (MacroEditorViewModel m) => m.ClearEnabled);
      buttons.Items.Add(delete);

      var help = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, null, Localization.LocalizeString("Help", 652));
      help.Click += (sender, e) => Application.Instance.AsyncInvoke(() => OnClickHelp());
      buttons.Items.Add(help);

      // ExtendedTextArea got into some weird state where TextReplacements.All would insert the edited TextArea content at the very top:
      // "<ETA content>last (visible) line of the TextArea\n<ETA content>"... so no extended textreplacements here
      m_macro_text_area = new TextArea { TextReplacements = TextReplacements.None, Wrap = false };
      // The background comes from the theme here and again on each theme change.
      m_macro_text_area.BackgroundColor = Rhino.UI.ThemeSettings.Content.List.Enabled.Background;
      m_macro_text_area.BindDataContext(c => c.Text, (MacroEditorViewModel m) => m.MacroText);
      m_macro_text_area.SelectionChanged += OnSelectionChanged;
      m_macro_text_area.KeyDown += (sender, e) => {
          if (e.IsKeyDown(Keys.Escape)) {
          // Escape is marked handled so no other handler acts on it, and the help topic opens
          // instead.
          e.Handled = true;
                OnClickHelp();
            }
      };


      Content = new RhinoPanelTableLayout
      {
        Rows =
        {
          buttons,
          m_macro_text_area
        }
      };

   
      m_macro_text_area.Focus();
      // #125432: Macro panel text color does not seem to be adjusting to system setting changes in 8.11

      LoadComplete += OnLoadComplete;

      // This pairs with the LoadComplete subscription, so an unloaded panel leaves no handler on
      // the static ThemeChanged event.
      UnLoad += OnUnLoad;
    }

    void OnThemeChanged(object sender, EventArgs e)
    {
      m_macro_text_area.BackgroundColor = Rhino.UI.ThemeSettings.Content.List.Enabled.Background;
    }

    static void OnClickHelp() { RhinoHelp.Show("information/rhinoscripting.htm"); }

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Focus is set only on a real show, so the user can type right away.
      if (reason == ShowPanelReason.Show)
        m_macro_text_area.Focus();
    }

    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
    }

    void OnSelectionChanged(object sender, EventArgs args)
    {
      // Only Text is bound, so the selection is copied on each change for RunMacro to read later.
      ViewModel.SelectedText = m_macro_text_area.SelectedText;
    }
    void OnLoadComplete(object sender, EventArgs e)
    {
      ThemeSettings.ThemeChanged += OnThemeChanged;
    }
    void OnUnLoad(object sender, EventArgs e)
    {
      ThemeSettings.ThemeChanged -= OnThemeChanged;
    }
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
    }
  }

  class MacroEditorViewModel : ViewModel
  {
    bool m_run_enabled;
    bool m_clear_enabled;
    string m_macro_text;
    string m_selected_text;

    public void RunMacro()
    {
      var macro = SanitizeMacroString(MacroText);
      var selected_running_macro = SanitizeMacroString(SelectedText);
      // For example, with text "Line\nCircle" and "Circle" selected, only Circle runs; with
      // nothing or only whitespace selected, both lines run.
      var run_macro = string.IsNullOrWhiteSpace(selected_running_macro) ? macro : selected_running_macro;
      if (string.IsNullOrWhiteSpace(run_macro))
        return;

      if (HostUtils.RunningOnWindows)
        RhinoApp.SetFocusToMainWindow();

      // compose an undo record label based on the macro lines
      var undo_label = run_macro.Replace("\n", ""); // remove new lines
      // Labels over 150 characters are cut to their first 100 plus "...", so a 160-character label
      // becomes 103 characters.
      if (undo_label.Length > 150) // limit the label length
        undo_label = undo_label.Substring(0, 100) + "...";

      // With no active document the record id is 0, and no record is ended afterward.
      var undo_record = RhinoDoc.ActiveDoc?.BeginUndoRecord(undo_label) ?? 0u;

      // The macro also serves as the display string for recently run commands, and echo is on.
      RhinoApp.RunScript(run_macro, run_macro, true);

      if (RhinoDoc.ActiveDoc != null && undo_record != 0u)
        RhinoDoc.ActiveDoc.EndUndoRecord(undo_record);
    }

    /// <summary>
    /// Trims both ends and turns each carriage return into a newline, so "\r\n" becomes two
    /// newlines; null gives an empty string.
    /// </summary>
    string SanitizeMacroString(string str) => str?.Trim().Replace("\r", "\n") ?? String.Empty;

    public void ClearMacro()
    {
      // The selection field is assigned directly rather than through SelectedText.
      MacroText = m_selected_text = String.Empty;
      RunEnabled = false;
      ClearEnabled = false;
    }

    public bool RunEnabled
    {
      get { return m_run_enabled; }
      set { SetProperty(value, ref m_run_enabled); }
    }
    public bool ClearEnabled
    {
      get { return m_clear_enabled; }
      set { SetProperty(value, ref m_clear_enabled); }
    }
    public string MacroText
    {
      get { return m_macro_text ?? String.Empty; }
      set
      {
        // When SetProperty reports a change, Run and Delete are enabled exactly when the text is
        // non-blank.
        if (SetProperty(value, ref m_macro_text))
        {
          bool nonempty = !string.IsNullOrWhiteSpace(m_macro_text);
          RunEnabled = ClearEnabled = nonempty;
        }
      }
    }
    public string SelectedText
    {
      get { return m_selected_text ?? String.Empty; }
      set { SetProperty(value, ref m_selected_text); }
    }
  }
}
