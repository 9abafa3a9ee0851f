using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  // A radio button that reports each change of its state.
  internal class TestRadioButton : UserInterfaceRadioButton
  {
    readonly string _setName;

    public TestRadioButton(string text, int group, string setName)
      : base(text, group)
    {
      _setName = setName;
    }

    protected override void OnCheckedChanged()
    {
      RhinoApp.WriteLine("{0}: {1} is {2}", _setName, Text,
                         Checked ? "on" : "off");
      // The new state is reported before the base handler runs.
      base.OnCheckedChanged();
    }
  }

  /// <summary>
  /// Puts up two radio button sets in one document grid, grouped by group
  /// number, plus a set of two buttons outside the grid. Click a button, or Tab
  /// to a set and use the arrow keys and Space. Run it again to remove them.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestRadioButtonControl : Command
  {
    public override string EnglishName => "TestRadioButtonControl";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // A second run removes everything added under this command's Id and stops, which is what
      // makes the command a toggle.
      if (doc.ViewUserInterface.RemoveByGroupId(Id) > 0)
      {
        doc.Views.Redraw();
        return Result.Success;
      }

      var grid = new UserInterfaceGrid(1)
      {
        Size = new SizeF(0, 0),
        Location = new PointF(6, 6),
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Top,
        BoundToActiveView = true,
        RowSpacing = 3,
        CornerRadius = 6,
        BorderThickness = 1,
        BackgroundColor = Color.FromArgb(120, 240, 240, 240),
        BorderColor = Color.FromArgb(140, 0, 0, 0),
        BackgroundClaimsMouse = false
      };
      grid.SetPadding(6);
      grid.SetColumnAutoWidth(0);
      grid.SetColumnContentAlignment(
        0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Middle);
      grid.AddHeading("Radio Button Test").TextHorizontalAlignment =
        ControlHorizontalAlignment.Left;

      // Buttons with the same group number act as one set, so both sets can share a single grid.
      TestRadioButton[] units = AddRadioButtonSet(
        grid, "Units", group: 1, "Millimeters", "Centimeters", "Inches");
      AddRadioButtonSet(
        grid, "Shading", group: 2, "Wireframe", "Shaded", "Rendered");

      // A text box after both sets, so Tab out of them has somewhere to land.
      var extra = new UserInterfaceTextBox();
      extra.PlaceholderText = "Tab lands here after the sets";
      extra.Size = new SizeF(180, 0);
      grid.AddChild(extra);

      doc.ViewUserInterface.Add(grid, Id);
      // Set after the grid is added, so the first check goes through the document collection and
      // is reported.
      units[0].Checked = true;

      // One set outside a container, one button per entry.
      string[] hands = { "Left hand", "Right hand" };
      for (int i = 0; i < hands.Length; i++)
      {
        // Group 3 differs from the grid sets, so these buttons stay apart even though they are in
        // the same view.
        var button = new TestRadioButton(hands[i], group: 3, "Hand")
        {
          Location = new PointF(6, 6 + i * 24),
          HorizontalAlignment = ControlHorizontalAlignment.Right,
          VerticalAlignment = ControlVerticalAlignment.Top,
          BoundToActiveView = true,
          Tooltip = "This set is not in a container"
        };
        doc.ViewUserInterface.Add(button, Id);
      }

      doc.Views.Redraw();
      RhinoApp.WriteLine(
        "Click a radio button, or Tab to a set and use the arrow keys and " +
        "Space.");
      RhinoApp.WriteLine("Run {0} again to take it down.", EnglishName);
      return Result.Success;
    }

    static TestRadioButton[] AddRadioButtonSet(
      UserInterfaceGrid grid, string setName, int group, params string[] labels)
    {
      grid.AddHeading(setName);
      var buttons = new TestRadioButton[labels.Length];
      for (int i = 0; i < labels.Length; i++)
      {
        buttons[i] = new TestRadioButton(labels[i], group, setName)
        {
          Tooltip = "Click to turn on. Tab reaches the set, the arrow keys " +
                    "move through it."
        };
        grid.AddChild(buttons[i]);
      }
      return buttons;
    }
  }
}
