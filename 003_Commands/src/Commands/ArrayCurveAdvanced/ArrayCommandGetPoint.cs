/*
 * Point getter that sets the default cursor when built and draws nothing of its own during dynamic
 * drawing.
 */
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.ArrayCurveAdvanced
{
  internal class ArrayCommandGetPoint : GetPoint
  {
    public ArrayCommandGetPoint()
    {
      base.SetCursor(CursorStyle.Default);
    }

    protected override void OnDynamicDraw(GetPointDrawEventArgs e)
    {
    }
  }
}
