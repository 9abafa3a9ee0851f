/*
 * Toggles a display conduit that draws a fixed 2D test scene in the view foreground through Eto
 * Graphics obtained from the display pipeline. First, an option prompt runs. Its toggle writes
 * straight into the global EtoExtensions.ShowRasterizedDrawingInMagenta flag and redraws, so each
 * change shows before confirming. Enter then flips the static conduit: a new one is enabled if
 * none exists, otherwise the existing one is disabled and dropped.
 */
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Toggles an Eto drawing conduit on and off. While the conduit is enabled it
  /// draws a small scene through the Eto graphics created for the display
  /// pipeline: strokes, fills, paths, text, transforms and clipping.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestEtoDisplayPipelineCommand : Command
  {
    /// <summary>
    /// Static so the next run of the command can find and disable the conduit it created.
    /// </summary>
    static EtoGraphicsConduit _conduit;

    public override string EnglishName => "TestEtoDisplayPipeline";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Starts from the current global flag, so the toggle reflects the last choice.
      var rasterToggle =
        new OptionToggle(
          EtoExtensions.ShowRasterizedDrawingInMagenta,
          "Off",
          "On");

      using (var go = new GetOption())
      {
        go.SetCommandPrompt(
          _conduit is null
            ? "Press Enter to turn the Eto display pipeline test conduit on"
            : "Press Enter to turn the Eto display pipeline test conduit off");
        go.AddOptionToggle("RasterizedInMagenta", ref rasterToggle);
        go.AcceptNothing(true);

        GetResult result;
        // Each click on the option returns Option and loops back to the prompt; Enter returns
        // Nothing, and anything else leaves the loop too.
        while (true)
        {
          result = go.Get();
          if (result != GetResult.Option)
          {
            break;
          }
          // Set the flag now and redraw to show the new state.
          EtoExtensions.ShowRasterizedDrawingInMagenta = rasterToggle.CurrentValue;
          doc.Views.Redraw();
        }

        // Cancelling keeps any flag change already made inside the loop but leaves the conduit as
        // it was.
        if (result != GetResult.Nothing)
        {
          return Result.Cancel;
        }
      }

      // Written again here so the flag matches the toggle even if no option was clicked.
      EtoExtensions.ShowRasterizedDrawingInMagenta = rasterToggle.CurrentValue;

      if (_conduit is not null)
      {
        _conduit.Enabled = false;
        _conduit = null;
        RhinoApp.WriteLine("Eto display pipeline test conduit disabled.");
      }
      else
      {
        _conduit = new EtoGraphicsConduit { Enabled = true };
        RhinoApp.WriteLine("Eto display pipeline test conduit enabled.");
      }
      RhinoApp.WriteLine(
        "Rasterized drawing: {0}.",
        EtoExtensions.ShowRasterizedDrawingInMagenta
          ? "drawn, in magenta"
          : "skipped");
      doc.Views.Redraw();

      return Result.Success;
    }

    class EtoGraphicsConduit : DisplayConduit
    {
      protected override void DrawForeground(DrawEventArgs e)
      {
        // The using declaration disposes the graphics when DrawForeground returns, after the Flush
        // at the end.
        using var graphics = e.Display.CreateEtoGraphics();

        // Vector strokes, fills and paths.
        var outlinePen = new Pen(Colors.Yellow, 2f);
        // Dash pattern with offset 0 and alternating lengths 4 and 2.
        var dashPen = new Pen(Colors.Cyan, 2f) { DashStyle = new DashStyle(0f, 4f, 2f) };
        // Alpha 96 of 255, so the fill is translucent over the view.
        var fillBrush = new SolidBrush(Color.FromArgb(96, 32, 160, 255));
        graphics.DrawRectangle(outlinePen, 20f, 20f, 200f, 120f);
        graphics.FillRectangle(fillBrush, 30f, 30f, 60f, 40f);
        graphics.DrawEllipse(dashPen, 120f, 30f, 90f, 100f);
        // The arc and the pie share the square at (240, 20) with side 120. The arc sweeps 30 to
        // 230 degrees and the pie 220 to 320, so they overlap for 10 degrees.
        graphics.DrawArc(outlinePen, 240f, 20f, 120f, 120f, 30f, 200f);
        graphics.FillPie(new SolidBrush(Colors.Orange), 240f, 20f, 120f, 120f, 220f, 100f);
        graphics.DrawLines(
          outlinePen,
          new[] {
            new PointF(20f, 170f),
            new PointF(80f, 220f),
            new PointF(140f, 165f),
            new PointF(200f, 230f)
          });
        using (var path = new GraphicsPath())
        {
          // The curve runs from (240, 170) to (380, 170); the two lines and CloseFigure then turn
          // it into a closed region down to y = 230.
          path.AddBezier(
            new PointF(240f, 170f),
            new PointF(280f, 120f),
            new PointF(330f, 240f),
            new PointF(380f, 170f));
          path.LineTo(380f, 230f);
          path.LineTo(240f, 230f);
          path.CloseFigure();
          // The gradient runs from the path's top left corner to its bottom right, red to blue.
          graphics.FillPath(
            new LinearGradientBrush(
              Colors.Red,
              Colors.Blue,
              new PointF(240f, 170f),
              new PointF(380f, 230f)),
            path);
          graphics.DrawPath(new Pen(Colors.White, 1.5f), path);
        }

        // Text.
        var font = SystemFonts.Default(14f);
        graphics.DrawText(font, Brushes.White, 20f, 250f, "DisplayPipelineGraphics - native text");

        // A transformed text draw.
        graphics.SaveTransform();
        graphics.TranslateTransform(20f, 290f);
        // Applied after the translation, so the text turns 15 degrees counterclockwise about (20,
        // 290) rather than about the origin.
        graphics.RotateTransform(-15f);
        graphics.DrawText(font, Brushes.LightGreen, 0f, 0f, "rotated + rasterized");
        graphics.RestoreTransform();

        // Clipping: a full width fill still lands inside the clip only.
        graphics.SetClip(new RectangleF(20f, 330f, 160f, 60f));
        // The fill spans x 0 to 400 and y 320 to 400, but only the clip rectangle of x 20 to 180
        // and y 330 to 390 shows.
        graphics.FillRectangle(new SolidBrush(Colors.SlateGray), 0f, 320f, 400f, 80f);
        // Clipped to x 20 to 180, the visible segment runs from y = 333 to y = 357.
        graphics.DrawLine(new Pen(Colors.Red, 3f), 0f, 330f, 400f, 390f);
        // Reset before Flush, so nothing drawn later is clipped.
        graphics.ResetClip();

        graphics.Flush();
      }
    }
  }
}
