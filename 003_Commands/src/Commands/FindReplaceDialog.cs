/*
 * Builds the semi-modal Find Text window, and also the entry that runs the same search from a
 * script without any window. Both static entry points create a FindReplaceVM for the document
 * serial number and give it the chosen text or hatch objects. The dialog then takes that view
 * model as its DataContext and forwards every button click to it. Control states come from
 * bindings to the view model, and the two combo boxes push typed text into it.
 */
#pragma warning disable CA1416

using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using System.Runtime.CompilerServices;
using Rhino.UI.Gumball;
using Rhino.Render;
using Rhino.Render.Fields;
using Eto.Serialization.Xaml;

namespace Commands.Commands
{
  class FindReplaceDialog : CommandDialog
  {
    /// <summary>
    /// Kept as fields so the PreLoad handler in ShowFindReplaceDialog can set their selected index
    /// after the view model has been seeded.
    /// </summary>
    Eto.Forms.ComboBox m_cbo_find;
    Eto.Forms.ComboBox m_cbo_replace;

    /// <summary>
    /// Evaluates to null whenever DataContext is not a FindReplaceVM, which is why the click
    /// handlers use VM?.
    /// </summary>
    FindReplaceVM VM => DataContext as FindReplaceVM;

    /// <summary>
    /// Scripted path: no window is created, and the view model itself drives the search through
    /// RunScripted.
    /// </summary>
    public static void RunFindReplaceScripted(uint doc_sn, List<ObjRef> annotationobjs)
    {
      var vm = new FindReplaceVM(doc_sn);
      vm.SetSelectedObjects(annotationobjs);

      vm.RunScripted();

    }


    public static void ShowFindReplaceDialog(uint doc_sn, List<ObjRef> annotationobjs)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(doc_sn);
      var vm = new FindReplaceVM(doc_sn);
      vm.SetSelectedObjects(annotationobjs);

      var dialog = new FindReplaceDialog(vm);
      // Runs before the window loads: the first entry of each history list becomes the current
      // find and replace text, and that entry is selected in its combo box. An empty history
      // leaves both the combo and the string untouched.
      dialog.PreLoad += (object sender, EventArgs args) =>
      {
        if (sender is FindReplaceDialog _dialog)
        {
          if (vm != null)
          {
            if (vm.FindStrings.Count > 0)
            {
              vm.FindString = vm.FindStrings[0];
              _dialog.m_cbo_find.SelectedIndex = 0;
            }
            if (vm.ReplaceStrings.Count > 0)
            {
              vm.ReplString = vm.ReplaceStrings[0];
              _dialog.m_cbo_replace.SelectedIndex = 0;
            }
          }
        }
      };

      dialog.ShowSemiModal(doc, Rhino.UI.RhinoEtoApp.MainWindow);
    }

    public FindReplaceDialog(FindReplaceVM vm)
    {
      // Must be assigned first, because the VM property read further down to fill the combo
      // DataStores returns null until DataContext holds the view model.
      DataContext = vm;

      Title = Localization.LocalizeString("Find Text", 1267);
      Resizable = true;
      MinimumSize = new Size(500, 0);

      // Only one dialog button is shown, and the default button's caption is changed to Close.
      Buttons = ShowButtons.Cancel;
      DefaultButton.Text = Localization.LocalizeString("Close", 2173);

      var l_find = new Eto.Forms.Label { Text = Localization.LocalizeString("Find", 292), VerticalAlignment = Eto.Forms.VerticalAlignment.Center };
      var l_replace = new Eto.Forms.Label { Text= Localization.LocalizeString("Replace", 295), VerticalAlignment = Eto.Forms.VerticalAlignment.Center };

      // Editable, so the user can type new text as well as choose from the history list.
      m_cbo_find = new Eto.Forms.ComboBox { DataStore = VM.FindStrings, ReadOnly = false };
      m_cbo_find.TextChanged += OnFindComboTextChanged;


      // Puts keyboard focus in the Find box each time the window appears.
      Shown += (object s, EventArgs e) =>
      {
        m_cbo_find.Focus();
      };
      m_cbo_replace = new Eto.Forms.ComboBox { DataStore = VM.ReplaceStrings, ReadOnly = false };
      m_cbo_replace.TextChanged += OnReplaceComboTextChanged;

      var b_find = new Eto.Forms.Button { Text = Localization.LocalizeString("Find next", 296) };
      b_find.Click += (object s, EventArgs e) =>
      {
        VM?.FindNextClicked();
      };
      // All four action buttons share the CanFind binding, so they are enabled or disabled
      // together.
      b_find.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.CanFind);

      var b_select_all = new Eto.Forms.Button { Text = Localization.LocalizeString("Select all", 310) };
      b_select_all.Click += (object s, EventArgs e) =>
      {
        VM?.SelectAllClicked();
      };
      b_select_all.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.CanFind);

      var b_replace = new Eto.Forms.Button { Text = Localization.LocalizeString("Replace", 1289) };
      b_replace.Click += (object s, EventArgs e) =>
      {
        VM?.ReplaceNextClicked();
      };
      b_replace.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.CanFind);

      var b_replace_all = new Eto.Forms.Button { Text = Localization.LocalizeString("Replace all", 325) };
      b_replace_all.Click += (object s, EventArgs e) =>
      {
        VM?.ReplaceAllClicked();
      };
      b_replace_all.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.CanFind);
      

      var cb_case = new Eto.Forms.CheckBox { Text = Localization.LocalizeString("Match case", 1291) };
      cb_case.CheckedBinding.BindDataContext((FindReplaceVM m) => m.MatchCase);
      var cb_ww = new Eto.Forms.CheckBox { Text = Localization.LocalizeString("Whole word", 1304) };
      cb_ww.CheckedBinding.BindDataContext((FindReplaceVM m) => m.WholeWord);
      var cb_locate = new Eto.Forms.CheckBox { Text = Localization.LocalizeString("Locate", 1306) };
      cb_locate.CheckedBinding.BindDataContext((FindReplaceVM m) => m.Locate);
      
      // rb_zoom is created with rb_pan as its group controller, so checking Pan unchecks
      // Zoom. The single CheckedChanged handler on rb_zoom therefore writes both states to
      // VM.Zoom.
      var rb_pan = new Eto.Forms.RadioButton { Text = Localization.LocalizeString("Pan", 1307), Checked = !vm.Zoom };
      // Pan and Zoom stay disabled unless Locate is checked.
      rb_pan.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.Locate);
      var rb_zoom = new Eto.Forms.RadioButton(rb_pan) { Text = Localization.LocalizeString("Zoom", 1308), Checked = vm.Zoom };
      rb_zoom.BindDataContext(c => c.Enabled, (FindReplaceVM m) => m.Locate);
      rb_zoom.CheckedChanged += (object sender, EventArgs args) =>
      {
        VM.Zoom = rb_zoom.Checked;
      };
      
      var size = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small);
      var s_radios = new StackLayout { Orientation = Orientation.Horizontal, Spacing = size.Width, Padding = new Padding(20, 0, 0, 0), Items = { rb_pan, rb_zoom } };
      var s_cb_options = new StackLayout { Spacing = size.Height, Items = { cb_case, cb_ww, cb_locate, s_radios } };

      var layout = new TableLayout();
      layout.Spacing = size;
      layout.Rows.Add(new TableRow(
        l_find, new TableCell(m_cbo_find, true), b_find, b_select_all
        ));

      layout.Rows.Add(new TableRow(
        l_replace, new TableCell(m_cbo_replace, true), b_replace, b_replace_all
        ));

      // The empty first cell moves the option checkboxes under the combo-box column.
      layout.Rows.Add(new TableRow(
        new TableCell(null, false), s_cb_options
        ));

      // A null row acts as a scaling filler that takes any extra height, so the rows above keep
      // their natural size when the dialog is resized.
      layout.Rows.Add(null);

      

      Content = layout;

      
    }

    /// <summary>
    /// Empty text is ignored, so clearing the Find box leaves the previous FindString in the view
    /// model.
    /// </summary>
    void OnFindComboTextChanged(object sender, EventArgs args)
    {
      var text = (sender as Eto.Forms.ComboBox)?.Text;
      if (text?.Length > 0)
      {
        VM.FindString = text;
      }
    }

    /// <summary>
    /// Unlike the Find box, empty text is passed on, so the replacement can be an empty string.
    /// </summary>
    void OnReplaceComboTextChanged(object sender, EventArgs args)
    {
      var text = (sender as Eto.Forms.ComboBox)?.Text;
      if (text != null)
      {
        VM.ReplString = text;
      }
    }
  }
}
