/*
 * Shows a modal dialog that previews a chosen SVG file as an Eto icon at a size set with a slider.
 * It shows three views: the icon on a light background, the same icon on a dark background, and a
 * dark-converted rendering on a dark background. The file name, SVG text and size are held in
 * static fields, so reopening the command restores the last file and size. OnLoadComplete redraws
 * the previews from that saved state. Picking a file or moving the slider goes through ReloadSVG,
 * which rebuilds the icons and disposes the ones they replace.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Input.Custom;
using Commands;
using Rhino.Input;
using Rhino.UI;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.IO;
using OpenFileDialog = Eto.Forms.OpenFileDialog;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestSVGPreviewCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestSvgPreview"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var dialog = new CommandDialog
      {
        Title = LocalName,
        Resizable = false,
        AutoSize = true,
        ShowHelpButton = false,
        Content = new ContentPanel()
      };
      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }

    class ContentPanel : Panel
    {
      /// <summary>
      /// Static so that the chosen file, its text and the size survive closing and reopening the
      /// dialog.
      /// </summary>
      static string _fileName;
      static string _svgText;

      public ContentPanel()
      {
        FileNameTextBox = new TextBox
        {
          ReadOnly = true,
          Width = 300
        };

        Padding = new Eto.Drawing.Padding(0);

        var filenameButton = new Button { Text = "Select File" };
        filenameButton.Click += (s, e) => GetImage();

        // Shows the file chosen in an earlier session of the dialog, which may be null on the
        // first run.
        FileNameTextBox.Text = _fileName;

        var filenameLayout = new RhinoTableLayout();
        filenameLayout.Rows.Add(new TableRow(filenameButton, new TableCell(FileNameTextBox, true)));

        LightPreview = new ImageView { BackgroundColor = System.Drawing.Color.FromArgb(233, 235, 239).ToEto() };
        // Panel color styling is turned off so the fixed light and dark backgrounds stay as set
        // instead of following the theme.
        RhinoLayout.DisablePanelColorStyling(LightPreview, backgrounds: true);
        DarkPreview = new ImageView { BackgroundColor = System.Drawing.Color.FromArgb(50, 50, 50).ToEto() };
        RhinoLayout.DisablePanelColorStyling(DarkPreview, backgrounds: true);
        ConvertedDarkPreview = new ImageView { BackgroundColor = System.Drawing.Color.FromArgb(50, 50, 50).ToEto() };
        RhinoLayout.DisablePanelColorStyling(ConvertedDarkPreview, backgrounds: true);

        var previewLayout = new RhinoTableLayout();
        previewLayout.Rows.Add(new TableRow(LightPreview, DarkPreview, ConvertedDarkPreview));

        var table = new RhinoTableLayout(RhinoLayout.PaddingType.Large);
        table.Rows.Add(filenameLayout);
        table.Rows.Add(previewLayout);
        // The null row takes up the spare height, which keeps the slider row at the bottom.
        table.Rows.Add(null);
        table.Rows.Add(new TableRow(new TableCell(CreateSlider())));
        Content = table;
      }

      protected override void Dispose(bool disposing)
      {
        base.Dispose(disposing);
        // DarkPreview shows the same image object as LightPreview, so disposing LightPreview's
        // image also covers it. Only the converted image needs a separate dispose.
        LightPreview.Image?.Dispose();
        ConvertedDarkPreview?.Image?.Dispose();
        LightPreview.Image = DarkPreview.Image = ConvertedDarkPreview.Image = null;
      }

      protected override void OnLoadComplete(EventArgs e)
      {
        base.OnLoadComplete(e);
        // Rebuilds the previews from the saved SVG text when the dialog reopens. Before any file
        // is chosen, nothing is shown.
        if (!string.IsNullOrEmpty(_svgText))
          ReloadSVG();
      }

      TextBox FileNameTextBox { get; }
      ImageView LightPreview { get; }
      ImageView DarkPreview { get; }
      ImageView ConvertedDarkPreview { get; }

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
        slider.SetMinMax(MinSize, MaxSize);
        slider.Value1 = SvgSize;
        slider.PropertyChanged += (s, e) =>
        {
          var source = s as Rhino.UI.Controls.Slider;
          if (source != null)
          {
            // Only changes to Value1 resize the icon. Other property notifications from the slider
            // are ignored.
            if (source.Value1.HasValue && e.PropertyName == nameof(source.Value1))
              SvgSize = (int)source.Value1.Value;
          }
        };
        return slider;
      }

      /// <summary>
      /// Static, so the last chosen size is reused the next time the dialog opens.
      /// </summary>
      static int _svgSize = 16;
      int SvgSize
      {
        get { return _svgSize; }
        set
        {
          // Values are clamped to the MinSize to MaxSize range, so 150 becomes 100 and 5 becomes
          // 16. An unchanged size, or a missing preview image, skips the reload.
          var size = Math.Min(Math.Max(MinSize, value), MaxSize);
          if (size != _svgSize)
          {
            _svgSize = size;
            if (LightPreview.Image != null)
              ReloadSVG();
          }
        }
      }
      int MinSize { get { return 16; } }
      int MaxSize { get { return 100; } }

      void GetImage()
      {
        var file = GetFilename();
        if (string.IsNullOrEmpty(file))
          return;
        try
        {
          // If reading fails, _svgText keeps its previous content and the ReloadSVG call below
          // redraws that earlier file.
          _svgText = File.ReadAllText(file);
        }
        catch
        {
          MessageBox.Show(ParentWindow, "Error reading SVG file\n'" + file + "'", "File Read Error", MessageBoxType.Information);
        }
        ReloadSVG();
      }

      void ReloadSVG()
      {
        try
        {
          var icon = string.IsNullOrWhiteSpace(_svgText)
            ? null
            : ImageResources.CreateEtoIcon(_svgText, SvgSize, SvgSize);
          // The old image is kept and disposed only after the new one is assigned, so the view
          // never holds an image that has already been disposed.
          var oldLightIcon = LightPreview.Image;
          DarkPreview.Size = LightPreview.Size = new Eto.Drawing.Size(SvgSize, SvgSize);
          DarkPreview.Image = LightPreview.Image = icon;
          oldLightIcon?.Dispose();
          var oldDarkIcon = ConvertedDarkPreview.Image;
          ConvertedDarkPreview.Image = string.IsNullOrWhiteSpace(_svgText)
              ? null
              : ImageResources.CreateEtoIcon(_svgText, SvgSize, SvgSize, true);
          oldDarkIcon?.Dispose();
        }
        catch
        {
          // The message names _fileName, which may be the previously chosen file if the latest
          // read failed.
          MessageBox.Show(ParentWindow, "Error creating Eto Icon for file\n'" + _fileName + "'", "Icon Creation Failed", MessageBoxType.Error);
        }
      }

      string GetFilename()
      {
        var dlg = new OpenFileDialog
        {
          Title = "Select SVG File",
        };
        // The last chosen file is offered again as the starting selection.
        if (!string.IsNullOrWhiteSpace(_fileName))
          dlg.FileName = _fileName;
        dlg.Filters.Add(new FileFilter("Scalable Vector Graphics (*.svg)", ".svg"));
        dlg.CurrentFilterIndex = 0;
        if (dlg.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
          return null;
        // The chosen path is stored in the static field and the read-only text box at the same
        // time.
        FileNameTextBox.Text = _fileName = dlg.FileName;
        return _fileName;
      }
    }
  }
}
