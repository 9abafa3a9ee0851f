// Stand-in for the host's Rhino.UI.Dialogs: the host shows no splash screen here.
namespace Rhino.UI
{
  /// <summary>
  /// These dialogs are simple Eto or Windows Forms windows built on the spot, and several options
  /// the host honours have no effect here.
  /// </summary>
  public static class Dialogs
  {
    /// <summary>
    /// This is empty here, unlike the host, which closes its splash screen.
    /// </summary>
    public static void KillSplash() { }
    /// <summary>The about box: its text goes to the command line.</summary>
    public static void ShowAboutDialog(bool forceSimpleDialog)
    {
      // This writes one line instead of opening the host's about window, and forceSimpleDialog is
      // ignored.
      RhinoApp.WriteLine("Host stand-in, version " + RhinoApp.Version);
    }

    /// <summary>A message box with an OK button.</summary>
    public static ShowMessageResult ShowMessage(string message, string title) { return ShowMessage(message, title, ShowMessageButton.OK, ShowMessageIcon.None); }
    /// <summary>A message box (an Eto one) that answers with the button it was closed with.</summary>
    public static ShowMessageResult ShowMessage(string message, string title, ShowMessageButton buttons, ShowMessageIcon icon)
    {
      return ShowMessage(null, message, title, buttons, icon);
    }

    /// <summary>
    /// The defaultButton, options and mode arguments are ignored, and Eto's OK is always passed as
    /// the default button, whereas the host uses the default button it is given.
    /// </summary>
    public static ShowMessageResult ShowMessage(object parent, string message, string title, ShowMessageButton buttons, ShowMessageIcon icon,
      ShowMessageDefaultButton defaultButton = ShowMessageDefaultButton.Button1, ShowMessageOptions options = ShowMessageOptions.None, ShowMessageMode mode = ShowMessageMode.ApplicationModal)
    {
      // Button sets other than OKCancel, YesNo and YesNoCancel, such as RetryCancel, get a lone OK
      // button here, whereas the host shows the buttons asked for.
      var eto_buttons = buttons == ShowMessageButton.OKCancel ? Eto.Forms.MessageBoxButtons.OKCancel
        : buttons == ShowMessageButton.YesNo ? Eto.Forms.MessageBoxButtons.YesNo
        : buttons == ShowMessageButton.YesNoCancel ? Eto.Forms.MessageBoxButtons.YesNoCancel : Eto.Forms.MessageBoxButtons.OK;
      var type = icon == ShowMessageIcon.Error ? Eto.Forms.MessageBoxType.Error
        : icon == ShowMessageIcon.Question ? Eto.Forms.MessageBoxType.Question
        : icon == ShowMessageIcon.Warning ? Eto.Forms.MessageBoxType.Warning : Eto.Forms.MessageBoxType.Information;
      var result = parent is Eto.Forms.Control control
        ? Eto.Forms.MessageBox.Show(control, message, title, eto_buttons, type, Eto.Forms.MessageBoxDefaultButton.OK)
        : Eto.Forms.MessageBox.Show(message, title, eto_buttons, type, Eto.Forms.MessageBoxDefaultButton.OK);
      switch (result)
      {
        case Eto.Forms.DialogResult.Ok: return ShowMessageResult.OK;
        case Eto.Forms.DialogResult.Cancel: return ShowMessageResult.Cancel;
        case Eto.Forms.DialogResult.Yes: return ShowMessageResult.Yes;
        case Eto.Forms.DialogResult.No: return ShowMessageResult.No;
      }
      return ShowMessageResult.None;
    }

    /// <summary>A list to pick one item from; the picked item, or null when cancelled.</summary>
    public static object ShowListBox(string title, string message, System.Collections.IList items, object selectedItem)
    {
      var list = new Eto.Forms.ListBox();
      foreach (var item in items) list.Items.Add(new Eto.Forms.ListItem { Text = item?.ToString(), Tag = item });
      int index = selectedItem == null ? -1 : items.IndexOf(selectedItem);
      list.SelectedIndex = index;
      var dialog = new Eto.Forms.Dialog<object> { Title = title };
      var ok = new Eto.Forms.Button { Text = "OK" };
      var cancel = new Eto.Forms.Button { Text = "Cancel" };
      ok.Click += (s, e) => dialog.Close((list.SelectedValue as Eto.Forms.ListItem)?.Tag);
      cancel.Click += (s, e) => dialog.Close(null);
      dialog.DefaultButton = ok; dialog.AbortButton = cancel;
      dialog.Content = new Eto.Forms.TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { new Eto.Forms.Label { Text = message }, new Eto.Forms.TableRow(list) { ScaleHeight = true }, new Eto.Forms.TableLayout(new Eto.Forms.TableRow(null, ok, cancel)) } };
      return dialog.ShowModal();
    }
    public static object ShowListBox(string title, string message, System.Collections.IList items) { return ShowListBox(title, message, items, null); }
    /// <summary>A list of check boxes; their states, or null when cancelled.</summary>
    public static bool[] ShowCheckListBox(string title, string message, System.Collections.IList items, System.Collections.Generic.IList<bool> checkState)
    {
      var boxes = new System.Collections.Generic.List<Eto.Forms.CheckBox>();
      for (int i = 0; i < items.Count; i++) boxes.Add(new Eto.Forms.CheckBox { Text = items[i]?.ToString(), Checked = checkState != null && i < checkState.Count && checkState[i] });
      var dialog = new Eto.Forms.Dialog<bool[]> { Title = title };
      var ok = new Eto.Forms.Button { Text = "OK" };
      var cancel = new Eto.Forms.Button { Text = "Cancel" };
      ok.Click += (s, e) => dialog.Close(boxes.ConvertAll(b => b.Checked == true).ToArray());
      cancel.Click += (s, e) => dialog.Close(null);
      dialog.DefaultButton = ok; dialog.AbortButton = cancel;
      var list = new Eto.Forms.StackLayout();
      foreach (var b in boxes) list.Items.Add(b);
      dialog.Content = new Eto.Forms.TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { new Eto.Forms.Label { Text = message }, new Eto.Forms.TableRow(new Eto.Forms.Scrollable { Content = list }) { ScaleHeight = true }, new Eto.Forms.TableLayout(new Eto.Forms.TableRow(null, ok, cancel)) } };
      return dialog.ShowModal();
    }
    /// <summary>The print width picker starting at the width; the chosen width, or the given one when it is cancelled.</summary>
    public static double ShowPrintWidths(string title, string message, double width)
    {
      var dialog = new Forms.PrintWidthDialog(title, message, width);
      return dialog.ShowModal() ? dialog.SelectedWidth : width;
    }
    static System.EventHandler<GetColorEventArgs> s_custom_color_dialog;
    /// <summary>Colour requests go to the handler from now on instead of the Eto colour dialog (null: back to it).</summary>
    public static void SetCustomColorDialog(System.EventHandler<GetColorEventArgs> handler) { s_custom_color_dialog = handler; }
    /// <summary>The colour picker (an Eto colour dialog, or the custom one set); true when a colour was chosen.</summary>
    public static bool ShowColorDialog(ref System.Drawing.Color color) { return ShowColorDialog(ref color, false, null); }
    public static bool ShowColorDialog(ref System.Drawing.Color color, bool includeButtonColors, string dialogTitle)
    {
      if (s_custom_color_dialog != null)
      {
        var args = new GetColorEventArgs(color, dialogTitle);
        s_custom_color_dialog(null, args);
        if (args.SelectedColor.IsEmpty) return false;
        color = args.SelectedColor;
        return true;
      }
      var dialog = new Eto.Forms.ColorDialog { Color = Eto.Drawing.Color.FromArgb(color.ToArgb()) };
      if (dialog.ShowDialog((Eto.Forms.Window)null) != Eto.Forms.DialogResult.Ok) return false;
      color = System.Drawing.Color.FromArgb(dialog.Color.ToArgb());
      return true;
    }
    public static bool ShowColorDialog(ref Display.Color4f color, bool allowAlpha)
    {
      var c = color.AsSystemColor();
      if (!ShowColorDialog(ref c, false, null)) return false;
      color = new Display.Color4f(allowAlpha ? c : System.Drawing.Color.FromArgb(255, c));
      return true;
    }
    /// <summary>The colour picker over the parent; colorCallback sees each colour picked while it is open.</summary>
    public static bool ShowColorDialog(object parent, ref Display.Color4f color, bool allowAlpha, System.Action<Display.Color4f> colorCallback)
    {
      var dialog = new Eto.Forms.ColorDialog { Color = new Eto.Drawing.Color(color.R, color.G, color.B, color.A), AllowAlpha = allowAlpha };
      dialog.ColorChanged += (s, e) => colorCallback?.Invoke(new Display.Color4f(dialog.Color.R, dialog.Color.G, dialog.Color.B, dialog.Color.A));
      if (dialog.ShowDialog(parent as Eto.Forms.Control) != Eto.Forms.DialogResult.Ok) return false;
      color = new Display.Color4f(dialog.Color.R, dialog.Color.G, dialog.Color.B, allowAlpha ? dialog.Color.A : 1f);
      return true;
    }
    /// <summary>A list of the active document's layers to pick one from; true when one was picked.</summary>
    public static bool ShowSelectLayerDialog(ref int layerIndex, string dialogTitle, bool showNewLayerButton, bool showSetCurrentButton, ref bool initialSetCurrentState)
    {
      // The showNewLayerButton, showSetCurrentButton and initialSetCurrentState arguments are not
      // used here. The list has no New Layer or Set Current button, unlike the host's layer
      // dialog, and initialSetCurrentState comes back unchanged.
      var doc = RhinoDoc.ActiveDoc;
      if (doc == null) return false;
      var layers = new System.Collections.Generic.List<DocObjects.Layer>();
      foreach (var layer in doc.Layers) if (!layer.IsDeleted) layers.Add(layer);
      int current = layerIndex;
      var picked = ShowListBox(dialogTitle, dialogTitle, layers, layers.Find(l => l.Index == current)) as DocObjects.Layer;
      if (picked == null) return false;
      layerIndex = picked.Index;
      return true;
    }
    /// <summary>A window showing the (read-only) text.</summary>
    public static void ShowTextDialog(string message, string title)
    {
      var dialog = new Eto.Forms.Dialog { Title = title };
      var close = new Eto.Forms.Button { Text = "Close" };
      close.Click += (s, e) => dialog.Close();
      dialog.AbortButton = close;
      dialog.Content = new Eto.Forms.TableLayout { Rows = { new Eto.Forms.TableRow(new Eto.Forms.TextArea { Text = message, ReadOnly = true }) { ScaleHeight = true }, new Eto.Forms.TableLayout(new Eto.Forms.TableRow(null, close)) } };
      dialog.ShowModal();
    }
    /// <summary>A Windows Forms message box.</summary>
    public static System.Windows.Forms.DialogResult ShowMessageBox(string message, string title, System.Windows.Forms.MessageBoxButtons buttons, System.Windows.Forms.MessageBoxIcon icon)
    {
      return System.Windows.Forms.MessageBox.Show(message, title, buttons, icon);
    }
    public static System.Windows.Forms.DialogResult ShowMessageBox(string message, string title) { return ShowMessageBox(message, title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None); }
  }
}
