/*
 * A hidden command opens a modal dialog that previews an SVG icon resource at a size chosen with a
 * slider. ContentPanel holds an ImageView and the slider. Moving the slider sets SvgSize, which
 * clamps the value to MinSize..MaxSize and reloads the icon only when the size has changed and an
 * image is already shown. The first load happens in OnLoadComplete, so ResourceId must be set
 * before the panel loads.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI;
using Eto.Serialization.Xaml;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Command = Rhino.Commands.Command;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestTalravioLoadSvgCommand : Command
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("TestTalravioSvg"); }
    }

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      var panel = new ContentPanel();
      // Set before ShowModal, because OnLoadComplete reads it to do the first load.
      panel.ResourceId = "Rhino.UI.Resources.svg.render_zoom_in.svg";

      var dialog = new CommandDialog
      {
        Title = LocalName,
        Resizable = false,
        AutoSize = true,
        Content = panel
      };
      dialog.UseRhinoStyle();
      // Blocks until the dialog closes; the command reports Success however it is closed.
      dialog.ShowModal(RhinoEtoApp.MainWindow);
      return Result.Success;
    }

    #region contentpanel


    class ContentPanel : Panel
    {
      public ContentPanel()
      {
        // Tweak padding of our content
        Padding = 0;

        Preview = new ImageView();
        var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None, RhinoLayout.SpacingType.Default);
        layout.Rows.Add(new TableRow(Preview));
        layout.Rows.Add(null);
        layout.Rows.Add(new TableRow(new TableCell(CreateSlider(), false) ));
        Content = layout;
           
      }

      protected override void OnLoadComplete(EventArgs e)
      {
        base.OnLoadComplete(e);

        // With no ResourceId the preview simply stays empty.
        if (!string.IsNullOrEmpty(ResourceId))
        {
          ReloadSVG();
        }
      }

      ImageView Preview
      {
        get;
      }

      Rhino.UI.Controls.Slider CreateSlider()
      {
        var slider = new Rhino.UI.Controls.Slider(this, false)
        {
          Decimals = 0,
          DrawEndLines = true,
          DrawTextOnTop = true,
          DrawTextLabels = true,
          MultipleValues = false
        };
        // Uses the same bounds as the SvgSize clamp, so slider values always pass through
        // unchanged.
        slider.SetMinMax(MinSize, MaxSize);
        slider.Value1 = SvgSize;

        slider.PropertyChanged += (s, e) =>
        {
          if (s is Rhino.UI.Controls.Slider sl)
          {
            // Other property changes are ignored; the cast truncates, e.g. 23.7 becomes 23.
            if (sl.Value1.HasValue && e.PropertyName == "Value1")
            {
              SvgSize = (int)sl.Value1.Value;
            }
          }
        };

        return slider;
      }

      /// <summary>
      /// Static, so a chosen size carries over to later runs of the command in the same session.
      /// </summary>
      private static int _svgSize = 16;

      int SvgSize
      {
        get { return _svgSize; }
        set
        {
          // Clamps out-of-range sizes, e.g. 150 becomes 100 and 5 becomes 16.
          int size = Math.Min(Math.Max(MinSize, value), MaxSize);

          // Loading is a fairly expensive operation, so only do it when
          // necessary
          if (size != _svgSize)
          {
            _svgSize = size;
            // Image is null until the first ReloadSVG sets it, so slider moves before that only
            // store the size.
            if (Preview.Image != null)
            {
              ReloadSVG();
            }
          }
        }
      }

      int MinSize
      {
        get { return 16; }
      }

      int MaxSize
      {
        get { return 100; }
      }

      private void ReloadSVG()
      {
        try
        {
          // Requests the icon at the same square size as the control, so it fills the preview
          // exactly.
          Preview.Size = new Size(SvgSize, SvgSize);
          Preview.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceId, new Size(SvgSize, SvgSize));
        }
        catch
        {
          MessageBox.Show(ParentWindow, "Error creating Eto Icon for file\n'" + ResourceId + "'", "Icon Creation Failed",
                          MessageBoxType.Information);
        }
      }

      public string ResourceId { get; set; }
    }


    #endregion
  }
}
