/*
 * A hidden command opens a modeless form holding a five-row tree grid and a button that calls
 * ReloadData on it. OldTestChangeBackgroundColor builds a similar form that also has a color
 * picker and a column of MyCustomCell buttons. In that form, a CellFormatting handler paints each
 * formatted cell with the picker's current color. The new color shows up when the Redraw button
 * reloads the grid and the cells are formatted again.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TreeGridViewCellFormatCommand : Rhino.Commands.Command
  {
    void OldTestChangeBackgroundColor(RhinoDoc doc)
    {
      // Read inside each CellFormatting call, so a new color only shows once the cells are
      // formatted again.
      var colorPicker = new ColorPicker { Value = Eto.Drawing.Colors.Red };

      // Create a new TreeGridItemCollection
      var collections = new TreeGridItemCollection();
      {
        // Each item has one value, shown by the TextBoxCell bound to column index 0.
        collections.Add(new TreeGridItem { Values = new[] { "item 00" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 01" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 02" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 03" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 04" } });
      }

      var treeSource = collections;

      var tree = new TreeGridView { ShowHeader = true };
      tree.Columns.Add(new GridColumn { HeaderText = "Name", DataCell = new TextBoxCell(0) });
      tree.Columns.Add(new GridColumn { HeaderText = "Button", DataCell = new MyCustomCell() });

      // Apply the data store to the grid
      tree.DataStore = treeSource;

      tree.CellFormatting += (sender, e) =>
                             {
                               // Do nothing if not a tree column
                               if (!(sender is TreeGridView) ||
                                   !(e.Item is TreeGridItem) ||
                                   e.Column == null)
                               {
                                 return;
                               }
                               e.BackgroundColor = colorPicker.Value;
                             };

      var reDrawButton = new Button { Text = "Redraw" };
      // Reloading forces every cell to be formatted again, which applies the current picker color.
      reDrawButton.Click += (sender, e) => { tree.ReloadData(); };

      var form = new Form { ClientSize = new Size(200, 400) };
      form.Content = new TableLayout
      {
        Rows =
        {
          new TableRow(colorPicker),
          new TableRow(reDrawButton),
          new TableRow(tree) { ScaleHeight = true },
        }
      };
      // Shown modelessly, so the method returns while the form stays open.
      form.Show(doc);
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("TreeGridViewReloadDataTest"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Create a new TreeGridItemCollection
      var collections = new TreeGridItemCollection();
      {
        collections.Add(new TreeGridItem { Values = new[] { "item 00" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 01" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 02" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 03" } });
        collections.Add(new TreeGridItem { Values = new[] { "item 04" } });
      }

      var treeSource = collections;

      var tree = new TreeGridView { ShowHeader = true };
      tree.Columns.Add(new GridColumn { HeaderText = "Name", DataCell = new TextBoxCell(0) });
      // Apply the data store to the grid
      tree.DataStore = treeSource;

      var button = new Button { Text = "Reload Data" };
      button.Click += (sender, e) => { tree.ReloadData(); };

      var form = new Form { ClientSize = new Size(200, 400) };
      form.Content = new TableLayout
      {
        Rows =
        {
          new TableRow(button),
          new TableRow(tree) { ScaleHeight = true}
        }
      };
      form.Show(doc);
      // Returns Success right away; the form stays open on its own after the command ends.
      return Result.Success;
    }
    class MyCustomCell : Eto.Forms.CustomCell
    {
      protected override Control OnCreateCell(Eto.Forms.CellEventArgs args)
      {
        var button = new Eto.Forms.Button();
        // One-way binding, so the button's text color follows the text color the grid gives this
        // cell.
        button.Bind(c => c.TextColor, args, a => a.CellTextColor, DualBindingMode.OneWay);
        return button;
      }


      /// <summary>
      /// Adds nothing beyond the base behavior, so buttons are not configured per row.
      /// </summary>
      protected override void OnConfigureCell(CellEventArgs args, Control control)
      {
        base.OnConfigureCell(args, control);
      }
    }
  }
}
