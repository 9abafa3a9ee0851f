/*
 * Hidden command that lists every color-valued theme setting, followed by each application paint
 * color, in a grid with name, hex and color picker columns inside a resizable dialog. A search box
 * filters rows by name about one second after typing, using a timer.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Eto.Drawing;
using Eto.Forms;
using System;
using System.Linq;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestThemeSettings : Rhino.Commands.Command
  {
    public override string EnglishName => nameof(TestThemeSettings);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var content = ThemeSettings.Content;

      var filteredList = new FilterCollection<ColorItem>();
      // Entries are ordered by Id; only values that are colors become rows, and other setting
      // kinds are skipped.
      foreach (var entry in content.Enumerate().OrderBy(r => r.Id))
      {
        var value = entry.Value;

        switch (value)
        {
          case Color color:
            filteredList.Add(new ColorItem { Name = entry.Id, Color = color });
            break;
        }
      }

      // Paint colors are added after all theme colors, named "PaintColor." plus the enum name and
      // converted to Eto colors.
      foreach (var item in Enum.GetValues(typeof(Rhino.ApplicationSettings.PaintColor)))
      {
        var name = Enum.GetName(typeof(Rhino.ApplicationSettings.PaintColor), item);
        // Enum values that have no name are skipped.
        if (string.IsNullOrEmpty(name)) continue;

        filteredList.Add(new ColorItem { Name = $"PaintColor.{name}", Color = Rhino.ApplicationSettings.AppearanceSettings.GetPaintColor((Rhino.ApplicationSettings.PaintColor)item).ToEto() });
      }

      var grid = new GridView
      {
        Size = new Size(400, 300),
        Columns =
        {
          new GridColumn
          {
            DataCell = new TextBoxCell { Binding = Binding.Property<ColorItem, string>(m=>m.Name) },
            HeaderText = "Name",
            Expand = true
          },
          new GridColumn
          {
            DataCell = new TextBoxCell { Binding = Binding.Property<ColorItem, string>(m=>m.Color.ToHex()) },
            HeaderText = "RGBA",
          },
          new GridColumn
          {
            DataCell = new CustomCell
            {
              CreateCell = e =>
              {
                var picker = new ColorPicker
                  {
                    AllowAlpha = true
                  };
                // Two-way binding writes a color chosen in the picker back to the row's
                // ColorItem.Color.
                picker.ValueBinding.BindDataContext((ColorItem m) => m.Color, DualBindingMode.TwoWay);

                return picker;
              }
            },
            Width = 80,
            HeaderText = "Color",
          }
        },
        DataStore = filteredList,
      };

      // Typing starts this one-second timer instead of filtering on every change.
      var timer = new UITimer { Interval = 1.0 };

      var search = new SearchBox { PlaceholderText = "Enter search filter" };
      search.TextChanged += (sender, e) =>
      {
        timer.Start();
      };

      search.Focus();
      timer.Elapsed += (sender, e) =>
      {
        // Stopping first makes each start produce a single filter pass.
        timer.Stop();
        // A blank search clears the filter and shows all rows; otherwise a row stays when its name
        // contains the text, ignoring case, so "paint" keeps every PaintColor row.
        if (string.IsNullOrWhiteSpace(search.Text))
          filteredList.Filter = null;
        else
          filteredList.Filter = c => c.Name.IndexOf(search.Text, StringComparison.OrdinalIgnoreCase) != -1;
      };

      var layout = new DynamicLayout { DefaultSpacing = Rhino.UI.Controls.RhinoLayout.Spacing() };
      layout.Add(search);
      layout.Add(grid);

      var dialog = new Rhino.UI.Forms.CommandDialog
      {
        Resizable = true,
        Content = layout,
      };

      dialog.ShowModal(RhinoEtoApp.MainWindow);

      return Result.Success;
    }

    /// <summary>
    /// Row model for the grid: Name comes from the setting Id or the paint color name.
    /// </summary>
    class ColorItem
    {
      public Color Color { get; set; }
      public string Name { get; set; } = string.Empty;
    }
  }
}
