/*
 * Sets, for each document linetype, whether it uses model units for print and display. A scripted
 * run prompts for one option and applies it to every linetype directly. An interactive run shows a
 * dialog with a linetype grid and a tri-state checkbox and edits rows in the grid's collection.
 * Those rows are copied back to the document only when the dialog returns Success. The checkbox
 * and the grid are coupled through a local is_clicking flag, so checkbox changes made by selection
 * code are not written back to the rows.
 */
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Eto.Drawing;
using Eto.Forms;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSetAllLinetypeScale : Rhino.Commands.Command
  {
    public TestSetAllLinetypeScale()
    {
      // Rhino only creates one instance of each command class defined in a
      // plug-in, so it is safe to store a refence in a static property.
      Instance = this;
    }

    ///<summary>The only instance of this command.</summary>
    public static TestSetAllLinetypeScale Instance
    {
      get; private set;
    }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName
    {
      get { return "TestSetAllLinetypeScale"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Scripted)
        return RunScripted(doc);

      return RunInteractive(doc);
    }

    private Result RunScripted(Rhino.RhinoDoc doc)
    {
      GetOption go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Set all linetype print and display states", 2582));
      int opt_model_units = go.AddOption(Localization.LocalizeString("UseModelUnits", 2583));
      int opt_layout_units = go.AddOption(Localization.LocalizeString("UseLayoutUnits", 2584));
      int opt_toggle = go.AddOption(Localization.LocalizeString("Toggle", 2585));

      if (Rhino.Input.GetResult.Option != go.Get())
        return Result.Cancel;

      // The chosen option is checked for each linetype. Toggle flips each linetype's own value, so
      // a mix of states stays mixed but inverted.
      foreach (var lt in doc.Linetypes)
      {
        if (go.OptionIndex() == opt_model_units)
          lt.AlwaysModelDistances = true;
        else if (go.OptionIndex() == opt_layout_units)
          lt.AlwaysModelDistances = false;
        else if (go.OptionIndex() == opt_toggle)
          lt.AlwaysModelDistances = !lt.AlwaysModelDistances;

        // Modify writes the edited linetype back at its own index.
        doc.Linetypes.Modify(lt, lt.LinetypeIndex, false);
      }

      doc.Views.Redraw();

      return Result.Success;
    }
    private Result RunInteractive(RhinoDoc doc)
    {
      // Set on mouse-up and cleared when the selection handler starts, so a Checked value set in
      // code does not push back into the rows.
      bool is_clicking = false;
      LineTypeGridView lt_gv = new LineTypeGridView(doc);
      CheckBox chk_units = new CheckBox();
      // A mouse-up marks the next CheckedChanged as coming from the user.
      chk_units.MouseUp += (sender, args) => is_clicking = true;
      chk_units.CheckedChanged += (sender, args) =>
      {
        if (!is_clicking)
          return;
        // SelectedRows yields row indexes into LineTypeCollection, and ElementAtOrDefault returns
        // null for an index past its end.
        var selected_items = lt_gv.SelectedRows.ToList();
        if (!selected_items.Any())
          return;
        foreach (var row_index in selected_items)
        {
          var item = lt_gv.LineTypeCollection.ElementAtOrDefault(row_index);
          if (item != null)
          {
            // Rows with LinetypeIndex -1 are forced to false whatever the checkbox shows.
            if (item.LinetypeIndex == -1)
              item.AlwaysModelDistances = false;
            else
            {
              // A null Checked value, the indeterminate state, leaves the rows as they are.
              if (chk_units.Checked.HasValue)
              {
                if (chk_units.Checked.Value)
                  item.AlwaysModelDistances = true;
                else
                  item.AlwaysModelDistances = false;
              }
            }
          }
        }
      };
      lt_gv.AllowMultipleSelection = true;
      lt_gv.SelectedItemsChanged += (sender, args) =>
      {
        // Clearing the flag first means the Checked assignments below do not edit rows through
        // CheckedChanged.
        is_clicking = false;
        var selected_items = lt_gv.SelectedRows.ToList();
        chk_units.Enabled = selected_items.Any();
        if (!selected_items.Any())
          return;
        // A single selected row with index -1 disables the checkbox and shows it unchecked.
        if (selected_items.Count == 1)
        {
          var item = lt_gv.LineTypeCollection.ElementAtOrDefault(selected_items.FirstOrDefault());
          if (item != null && item.LinetypeIndex == -1)
          {
            chk_units.Enabled = false;
            chk_units.Checked = false;
            return;
          }
        }
        // The checkbox starts from the first row's value and becomes indeterminate (null) at the
        // first row that differs. For example, rows valued true, true, false show true, then null
        // at the third row. Rows with index -1 are set to false during this scan but are not
        // compared.
        var first_item_value = lt_gv.LineTypeCollection.ElementAtOrDefault(selected_items.FirstOrDefault())?.AlwaysModelDistances;
        chk_units.Checked = first_item_value;
        foreach (var row_index in selected_items)
        {
          var item = lt_gv.LineTypeCollection.ElementAtOrDefault(row_index);
          if (item != null)
          {
            if (item.LinetypeIndex == -1)
              item.AlwaysModelDistances = false;
            else if (item.AlwaysModelDistances != first_item_value)
            {
              chk_units.Checked = null;
              break;
            }
          }
        }
      };

      var options_list = new OptionsList(true, 0, false);
      options_list.AddSection(Localization.LocalizeString("Print and Display", 2590), 0);
      options_list.AddSectionItem(Localization.LocalizeString("Use model units", 2591), chk_units, 2);

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.Normal, RhinoLayout.SpacingType.None);
      layout.Rows.Add(new TableRow(new TableCell(lt_gv, true)) { ScaleHeight = true });
      layout.Rows.Add(new TableRow(new TableCell(options_list, true)));

      var dialog = new CommandDialog();
      dialog.Title = Localization.LocalizeString("Select Linetypes", 2586);
      dialog.Size = new Size(300, 400);
      dialog.MinimumSize = new Size(300, 400);
      dialog.Resizable = true;
      dialog.Content = layout;

      // Cancel or any other non-Success result returns before any document linetype is touched.
      var rc = dialog.ShowModal(RhinoEtoApp.MainWindow);
      if (rc != Result.Success)
        return rc;

      // Rows are matched to document linetypes by id, and a row whose id is not found is skipped.
      foreach (var item in lt_gv.LineTypeCollection)
      {
        var lt = doc.Linetypes.FindId(item.LineTypeId);
        if (lt != null)
        {
          lt.AlwaysModelDistances = item.AlwaysModelDistances;
          doc.Linetypes.Modify(lt, lt.LinetypeIndex, true);
        }
      }

      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
