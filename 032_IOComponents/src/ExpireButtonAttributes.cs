using System.Drawing;
using System.Windows.Forms;

using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;

namespace IOComponents
{
  /// <summary>
  /// Component attributes with a button under the component. Clicking the button solves the
  /// component again; <see cref="Pressed"/> is true during that solution, so the component can
  /// tell it from other solutions.
  /// </summary>
  public abstract class ExpireButtonAttributes : GH_ComponentAttributes
  {
    const int ButtonHeight = 22;

    protected ExpireButtonAttributes(IGH_Component owner) : base(owner) { }

    /// <summary>
    /// The text on the button.
    /// </summary>
    protected abstract string DisplayText { get; }

    /// <summary>
    /// Whether the button is shown.
    /// </summary>
    protected abstract bool Visible { get; }

    /// <summary>
    /// True while the button is held down and during the solution its click starts.
    /// </summary>
    public bool Pressed { get; private set; }

    RectangleF ButtonBounds;

    protected override void Layout()
    {
      base.Layout();

      if (Visible)
      {
        var bounds = Bounds;
        ButtonBounds = new RectangleF(bounds.X, bounds.Bottom, bounds.Width, ButtonHeight);
        Bounds = RectangleF.Union(bounds, ButtonBounds);
      }
      else ButtonBounds = RectangleF.Empty;
    }

    protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
    {
      base.Render(canvas, graphics, channel);

      if (channel == GH_CanvasChannel.Objects && !ButtonBounds.IsEmpty)
      {
        var box = ButtonBounds;
        box.Inflate(-2, -2);
        using (var capsule = GH_Capsule.CreateTextCapsule(box, box, Pressed ? GH_Palette.Grey : GH_Palette.Black, DisplayText))
          capsule.Render(graphics, Selected, Owner.Locked, false);
      }
    }

    public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Left && !ButtonBounds.IsEmpty && ButtonBounds.Contains(e.CanvasLocation) && !Owner.Locked)
      {
        Pressed = true;
        sender.Refresh();
        return GH_ObjectResponse.Capture;
      }
      return base.RespondToMouseDown(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (Pressed)
      {
        try
        {
          // Released outside the button, the click is dropped.
          if (ButtonBounds.Contains(e.CanvasLocation))
            Owner.ExpireSolution(true);
        }
        finally { Pressed = false; }

        sender.Refresh();
        return GH_ObjectResponse.Release;
      }
      return base.RespondToMouseUp(sender, e);
    }
  }
}
