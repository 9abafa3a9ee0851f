/*
 * Extends Rhino's multi-gumball getter so every dynamic redraw shows a one-line status of the
 * current gumball transform along the viewport's bottom edge; TransformText builds that line from
 * GetTransform and InDrag.
 */
namespace Commands.Commands.Developer
{
  internal class CustomGumballs : Rhino.Input.Custom.MultiGumball
  {
    string ValueString(double value)
    {
      // Shows Unknown instead of Rhino's unset sentinel as the amount.
      if (value == Rhino.RhinoMath.UnsetValue)
        return "Unknown";

      return value.ToString();
    }

    public string TransformText()
    {
      string result = "No gumball picked";
      int iGumball = 0;
      Rhino.UI.Gumball.GumballMode mode = default;
      double amount = 0;
      // When GetTransform returns false, the default message is kept.
      if (GetTransform(ref iGumball, ref mode, ref amount))
      {
        string what = InDrag ? "Dragging" : "Picked";
        result = $"{what} gumball {iGumball}, Mode: {mode.ToString()}, Amount: {ValueString(amount)}";
      }
      return result;
    }
    protected override void OnDynamicDraw(Rhino.Input.Custom.GetPointDrawEventArgs e)
    {
      base.OnDynamicDraw(e);

      int height = 12;
      var size = e.Display.Viewport.Size;
      // Puts text 12 pixels up from the bottom; a 600-pixel-high viewport gives y = 588.
      var xy = new Rhino.Geometry.Point2d(0, size.Height - height);
      e.Display.Draw2dText(TransformText(), System.Drawing.Color.Black, xy, false, height);
    }
  }
}
