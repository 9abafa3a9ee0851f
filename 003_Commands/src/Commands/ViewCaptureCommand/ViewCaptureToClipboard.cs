/*
 * Captures one of the document's views to a bitmap and puts it on the clipboard. RunCommand loads
 * the stored capture settings for the list of views and sizes them from the active viewport when
 * needed. It then lets the user edit them, through command-line options when scripted or a modal
 * dialog otherwise. Both paths change the same settings object by reference. The image is then
 * rendered, converted for the clipboard, and the settings are saved back only after a successful
 * copy.
 */
using Eto.Forms;

namespace Commands.Commands.ViewCaptureCommand
{
  using System;
  using System.Collections.Generic;
  using System.Drawing;
  using System.Drawing.Imaging;
  using System.Runtime.InteropServices;

  using Rhino;
  using Rhino.Commands;
  using Rhino.Geometry;
  using Rhino.Input;
  using Rhino.Input.Custom;
  using Rhino.UI;
  using Rhino.UI.Forms;

  using Rhino.Display;
  using Rhino.DocObjects;

  /// <summary>
  /// Transparent style lets the command run while another command is active.
  /// </summary>
  [CommandStyle(Style.Transparent)]
  public class ViewCaptureToClipboard : Command
  {
    /// <summary>
    /// Set on the first scripted run of this command object so later scripted runs keep the stored
    /// size instead of resetting it to the viewport.
    /// </summary>
    private bool scripted_res_set;

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME(nameof(ViewCaptureToClipboard)); }
    }

    /// <summary>
    /// Returns Failure when there is no active view, any result other than Success from the option
    /// step, or any exception while building the clipboard image.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoView view = doc.Views.ActiveView;
      if (view?.MainViewport == null)
      {
        return Result.Failure;
      }

      // The active view is put at index 0 and views without an active viewport are skipped;
      // model.ViewIndex later indexes this same list.
      List<RhinoView> views = new List<RhinoView>();
      foreach (RhinoView v in doc.Views.GetViewList(ViewTypeFilter.All))
      {
        if (v.ActiveViewport == null)
        {
          continue;
        }

        if (v.Equals(view))
        {
          views.Insert(0, v);
        }
        else
        {
          views.Add(v);
        }
      }

      ViewCaptureProperties model = ViewCaptureProperties.FromSettings(Settings, views.ToArray(), null, false);
      // A non-empty realtime display id ties the transparency option to the document's render
      // settings, read here and written back after the options step.
      Guid uuid = doc.Views.ActiveView.DisplayPipeline.DisplayPipelineAttributes.RealtimeDisplayId;
      if (uuid != Guid.Empty)
      {
        model.Transparent = doc.RenderSettings.TransparentBackground;
      }
      model.Extension = "png";

      // && binds tighter than ||, so this runs when the source is the viewport, or on a scripted
      // run before the size was first set.
      if (model.ResolutionSource == Resolutions.Viewport || mode == RunMode.Scripted && !scripted_res_set)
      {
        // Running in scripted mode, it must use the current viewport size by default
        if (mode == RunMode.Scripted)
        {
          scripted_res_set = true;
        }

        if (model.Unit != SizeUnit.Pixels)
        {
          switch (model.Unit)
          {
            case SizeUnit.Inches:
              if (model.Dpi > 0)
              {
                // Pixels divided by DPI give inches: a 960 by 540 viewport at 96 dpi gives 10 by
                // 5.625 inches. The Dpi > 0 guard keeps a zero DPI from dividing by zero.
                model.Height = view.MainViewport.Size.Height / model.Dpi;
                model.Width = view.MainViewport.Size.Width / model.Dpi;
              }

              break;
            case SizeUnit.Millimeters:
              if (model.Dpi > 0)
              {
                // Millimeters use a factor of 25.4 per inch, e.g. 960 px at 96 dpi gives 254 mm.
                model.Height = 25.4 * (view.MainViewport.Size.Height / model.Dpi);
                model.Width = 25.4 * (view.MainViewport.Size.Width / model.Dpi);
              }

              break;
            case SizeUnit.Centimeters:
              if (model.Dpi > 0)
              {
                // Centimeters use 2.54 per inch, e.g. 960 px at 96 dpi gives 25.4 cm.
                model.Height = 2.54 * (view.MainViewport.Size.Height / model.Dpi);
                model.Width = 2.54 * (view.MainViewport.Size.Width / model.Dpi);
              }

              break;
          }
        }
        else
        {
          // Pixel units take the viewport size unchanged.
          model.Width = view.MainViewport.Size.Width;
          model.Height = view.MainViewport.Size.Height;
        }
      }

      // model is passed by reference so edits made in either path reach the capture below.
      Result rc = mode == RunMode.Scripted ? RunScript(ref model) : RunInteractive(ref model);
      if (rc != Result.Success)
      {
        return rc;
      }

      if (uuid != Guid.Empty)
      {
        doc.RenderSettings.TransparentBackground = model.Transparent;
      }

      // Tiled-capture autosave registration is switched on only for the duration of the capture
      // call.
      UnsafeNativeMethods.RHC_RegisterAutosaveForTiledCapture(true);
      Eto.Drawing.Size result = model.ConvertToPixels();
      // Screen items are not scaled and no preview is drawn; the view is picked by model.ViewIndex
      // from the list built above.
      Bitmap img = new ViewCapture
      {
        Width = result.Width,
        Height = result.Height,
        ScaleScreenItems = false,
        DrawAxes = model.DrawAxes,
        DrawGrid = model.DrawGrid,
        DrawGridAxes = model.DrawGridAxes,
        TransparentBackground = model.Transparent,
        Preview = false,
        RealtimeRenderPasses = model.Passes
      }.CaptureToBitmap(views[model.ViewIndex]);
      UnsafeNativeMethods.RHC_RegisterAutosaveForTiledCapture(false);

      // The render DPI is truncated to an integer and stamped on the clipboard bitmap as its
      // resolution.
      int resDpi = (int)doc.RenderSettings.ImageDpi;

      try
      {
        // Without transparency, a capture whose format compares above 24bpp RGB is redrawn into a
        // 24bpp bitmap, dropping the alpha channel.
        if (!model.Transparent && img.PixelFormat > PixelFormat.Format24bppRgb)
        {
          using (Bitmap b = new Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb))
          {
            b.SetResolution(resDpi, resDpi);

            using (Graphics gb = Graphics.FromImage(b))
            {
              gb.DrawImage(img, new RectangleF(0, 0, img.Width, img.Height));

              // The ViewCapture supports 4 bytes per pixel. Eto does not handle 4 bytes per pixel
              // bitmaps with alpha correctly, so we create a 3 bytes per pixel copy to copy into the clipboard
              new Eto.Forms.Clipboard().Image = b.ToEto();
            }
          }
        }
        else
        {
          using (Bitmap b = new Bitmap(img.Width, img.Height))
          {
            b.SetResolution(resDpi, resDpi);

            using (Graphics gb = Graphics.FromImage(b))
            {
              gb.DrawImage(img, new RectangleF(0, 0, img.Width, img.Height));
              // The capture is converted with a fully transparent background color, then its
              // colors are divided by alpha before it goes to the clipboard.
              Eto.Drawing.Bitmap etoBitmap = img.ToEto(Eto.Drawing.Color.FromArgb(0, 0, 0, 0));
              UndoPremultipliedAlpha(etoBitmap);

              new Eto.Forms.Clipboard().Image = etoBitmap;
            }
          }
        }
      }
      catch
      {
        // Any exception while converting or copying ends the command as Failure, and the settings
        // are not saved.
        return Result.Failure;
      }

      // Saving only here means a cancelled or failed run leaves the stored settings unchanged.
      model.SaveToSettings(Settings);

      return Result.Success;
    }

    /// <summary>
    /// Shows a dialog with the <see cref="ViewCapturePanel"/>. The result of the actual capture operation is returned.
    /// </summary>
    private static Result RunInteractive(ref ViewCaptureProperties model)
    {
      model.Update = true;

      CommandDialog win = new CommandDialog
      {
        Title = Localization.LocalizeString("View Capture Settings", 639),
        Resizable = true,
        DataContext = model
      };

      win.Content = new ViewCapturePanel(true);
      win.ClientSize = new Eto.Drawing.Size(380, 580);
      win.MinimumSize = new Eto.Drawing.Size(340, 560);
      // Starts at Nothing, so the shown dialog returns Nothing unless something sets another
      // result before it closes.
      win.Result = Result.Nothing;
      win.ShowHelpButton = true;
      win.HelpButtonClick += WinOnHelpButtonClick;
      return win.ShowModal(RhinoEtoApp.MainWindow);
    }

    private static void WinOnHelpButtonClick(object sender, EventArgs eventArgs)
    {
      RhinoHelp.Show("commands/viewcapturetoclipboard.htm");
    }

    /// <summary>
    /// Uses Rhino command options to update the <see cref="ViewCaptureProperties"/> and to execute the view capture.
    /// </summary>
    private static Result RunScript(ref ViewCaptureProperties model)
    {
      // Each pass rebuilds the options from the current model values, so the prompt shows the
      // latest values and offers Scale or DPI to match the unit.
      Result rc = Result.Success;

      List<LocalizeStringPair> localized_units = ViewCaptureProperties.localized_units;
      GetString gs = new GetString();
      gs.SetCommandPrompt(Localization.LocalizeString("Press enter to capture", 499));
      gs.AcceptNothing(true);
      while (rc == Result.Success)
      {
        gs.ClearCommandOptions();
        int idx_unit = gs.AddOptionList(Localization.LocalizeCommandOptionName("Unit", 1121), localized_units, (int)model.Unit);
        // Width and height are truncated to whole numbers for the prompt, with a lower limit of 1.
        OptionDouble width = new OptionDouble((int)model.Width, true, 1);
        int idx_width = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Width", 918), ref width);
        OptionDouble height = new OptionDouble((int)model.Height, true, 1);
        int idx_height = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Height", 919), ref height);

        OptionDouble scale = new OptionDouble(model.ResolutionScale);
        OptionDouble dpi = new OptionDouble(model.Dpi, true, 1);

        // -1 keeps whichever of Scale or DPI was not added from matching a selected option index.
        int idx_scale = -1;
        int idx_dpi = -1;

        if (model.Unit == SizeUnit.Pixels)
        {
          idx_scale = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Scale", 1122), ref scale);
        }
        else
        {
          idx_dpi = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("DPI", 1123), ref dpi);
        }
        OptionToggle lockAspectRatio = new OptionToggle(model.LockAspectRatio, Localization.LocalizeCommandOptionValue("No", 967), Localization.LocalizeCommandOptionValue("Yes", 968));
        int idx_lockAspectRatio = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("LockApectRatio", 916), ref lockAspectRatio);
        OptionToggle drawGrid = new OptionToggle(model.DrawGrid, Localization.LocalizeCommandOptionValue("No", 926), Localization.LocalizeCommandOptionValue("Yes", 927));
        int idx_drawGrid = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("DrawGrid", 921), ref drawGrid);
        OptionToggle drawAxes = new OptionToggle(model.DrawAxes, Localization.LocalizeCommandOptionValue("No", 928), Localization.LocalizeCommandOptionValue("Yes", 929));
        int idx_drawAxes = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("DrawWorldAxes", 922), ref drawAxes);
        OptionToggle drawGridAxes = new OptionToggle(model.DrawGridAxes, Localization.LocalizeCommandOptionValue("No", 930), Localization.LocalizeCommandOptionValue("Yes", 931));
        int idx_drawGridAxes = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("DrawCPlaneAxes", 923), ref drawGridAxes);
        LocalizeStringPair caption_false = Localization.LocalizeCommandOptionValue("False", 1239);
        gs.AddOption(Localization.LocalizeCommandOptionName("ScaleDrawing", 920), caption_false, true);
        OptionToggle transparent = new OptionToggle(model.Transparent, Localization.LocalizeCommandOptionValue("No", 932), Localization.LocalizeCommandOptionValue("Yes", 933));
        int idx_transparent = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("TransparentBackground", 925), ref transparent);
        OptionInteger passes = new OptionInteger(model.Passes, true, 1);
        int idx_passes = gs.AddOptionInteger(Localization.LocalizeCommandOptionName("NumberOfPasses", 1124), ref passes);
        GetResult res = gs.Get();
        // Enter (nothing typed) is the capture the prompt asks for.
        rc = res == GetResult.Nothing ? Result.Success : gs.CommandResult();
        // The loop ends on cancel, on Enter, or on any input that is not an option; Enter leaves
        // rc at Success, so the capture proceeds.
        if (rc != Result.Success || GetResult.Option != res || gs.Option() == null)
        {
          break;
        }

        // Unit is tested on its own, outside the chain below, and only records the new unit.
        if (idx_unit == gs.Option().Index)
        {
          // SizeUnit
          model.Unit = (SizeUnit)gs.Option().CurrentListOptionIndex;
        }

        if (idx_lockAspectRatio == gs.Option().Index)
        {
          // Lock Aspect Ratio option
          model.LockAspectRatio = lockAspectRatio.CurrentValue;
        }
        else if (idx_width == gs.Option().Index)
        {
          // Specified width
          model.ResolutionSource = Resolutions.Custom;

          // With the lock on, the old ratio rescales the other side. For example, 1920 by 1080
          // with a new width of 960 gives a ratio of 0.5625 and a height of 540. The Width > 0
          // test keeps a zero width from being divided by.
          if (model.LockAspectRatio && model.Width > 0)
          {
            double optionHW = model.Height / model.Width;

            model.Width = width.CurrentValue;

            model.Height = optionHW * model.Width;
          }
          else
          {
            model.Width = width.CurrentValue;
          }
        }
        else if (idx_height == gs.Option().Index)
        {
          // Specified height
          model.ResolutionSource = Resolutions.Custom;

          if (model.LockAspectRatio && model.Height > 0)
          {
            double optionWH = model.Width / model.Height;

            model.Height = height.CurrentValue;

            model.Width = optionWH * model.Height;
          }
          else
          {
            model.Height = height.CurrentValue;
          }

          // In pixel units both sides are truncated to whole pixels after a height change.
          if (model.Unit == SizeUnit.Pixels)
          {
            model.Width = (int)model.Width;
            model.Height = (int)model.Height;
          }
        }
        else if (idx_drawGrid == gs.Option().Index)
        {
          model.DrawGrid = drawGrid.CurrentValue;
        }
        else if (idx_drawAxes == gs.Option().Index)
        {
          model.DrawAxes = drawAxes.CurrentValue;
        }
        else if (idx_drawGridAxes == gs.Option().Index)
        {
          model.DrawGridAxes = drawGridAxes.CurrentValue;
        }
        else if (idx_transparent == gs.Option().Index)
        {
          model.Transparent = transparent.CurrentValue;
        }
        else if (idx_scale == gs.Option().Index)
        {
          // Scale factor
          model.ResolutionScale = scale.CurrentValue;
        }
        else if (idx_dpi == gs.Option().Index)
        {
          // DPI
          model.Dpi = dpi.CurrentValue;
        }
        else if (idx_passes == gs.Option().Index)
        {
          model.Passes = passes.CurrentValue;
        }
      }

      return rc;
    }

#pragma warning disable CA1416 // Validate platform compatibility

    /// <summary>
    /// Reverses premultiplied alpha in place. Eto color channels run from 0 to 1, so a pixel with
    /// red 0.25 and alpha 0.5 becomes red 0.5. Fully transparent and fully opaque pixels are left
    /// unchanged, which also avoids dividing by zero.
    /// </summary>
    public static void UndoPremultipliedAlpha(Eto.Drawing.Bitmap bitmap)
    {
      using (var data = bitmap.Lock())
      {
        int width = bitmap.Width;
        int height = bitmap.Height;
        for (int x = 0; x < width; x += 1)
        {
          for (int y = 0; y < height; y += 1)
          {
            var c = data.GetPixel(x, y);
            if (c.A > 0 && c.A < 1)
              data.SetPixel(x, y, new Eto.Drawing.Color(c.R / c.A, c.G / c.A, c.B / c.A, c.A));
          }
        }
      }
    }
#pragma warning restore CA1416 // Validate platform compatibility
  }
}
