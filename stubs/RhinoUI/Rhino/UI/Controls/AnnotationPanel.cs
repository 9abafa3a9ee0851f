// Stand-in for the host's annotation panel: the base of the text and dimension editor panels, with the toggle button images and the font list's item formatting.
using System.Collections.Generic;

namespace Rhino.UI.Controls
{
  public class AnnotationPanel : Eto.Forms.Panel
  {
    /// <summary>The editor: a text box for the annotation's text (when it has one) and a height box (when it has one).</summary>
    protected AnnotationPanel(bool hasTextStringBox = true, bool hasHeightBox = false)
    {
      var layout = new Eto.Forms.DynamicLayout { Spacing = new Eto.Drawing.Size(4, 4) };
      if (hasTextStringBox)
      {
        TextBox = new Eto.Forms.TextArea();
        TextBox.TextBinding.BindDataContext((ViewModels.AnnotationViewModel m) => m.TextString);
        layout.Add(TextBox, yscale: true);
      }
      if (hasHeightBox)
      {
        var height = new Eto.Forms.NumericStepper { DecimalPlaces = 3, MinValue = 0 };
        height.ValueBinding.BindDataContext((ViewModels.AnnotationViewModel m) => m.TextHeight);
        layout.Add(height);
      }
      Content = layout;
    }

    /// <summary>The text box, null when the editor has none.</summary>
    public Eto.Forms.TextArea TextBox { get; }

    public void SetDataContext(object viewModel) { DataContext = viewModel; }

    /// <summary>Gives the dialog the size the editor needs.</summary>
    public void SizeDialogToContent(Eto.Forms.Window dialog)
    {
      if (dialog != null) dialog.MinimumSize = new Eto.Drawing.Size(327, TextBox == null ? 200 : 449);
    }

    static readonly Dictionary<ToggleButtonType, Eto.Drawing.Image> g_images = new Dictionary<ToggleButtonType, Eto.Drawing.Image>();

    /// <summary>The image of a toggle button: a blank placeholder per kind (the host's icons are not here).</summary>
    public static Eto.Drawing.Image GetImage(ToggleButtonType type)
    {
      if (!g_images.TryGetValue(type, out var image))
        g_images[type] = image = new Eto.Drawing.Bitmap(16, 16, Eto.Drawing.PixelFormat.Format32bppRgba);
      return image;
    }

    /// <summary>Shows each font of a font list in its own family.</summary>
    public static void FormatFontDropDownItems(Eto.Forms.DropDownFormatEventArgs e, Eto.Forms.DropDown dropDown)
    {
      var name = (e.Item as DocObjects.FontQuartet)?.QuartetName ?? (e.Item as DocObjects.Font)?.QuartetName;
      if (!string.IsNullOrEmpty(name) && e.Font != null)
        e.Font = new Eto.Drawing.Font(name, e.Font.Size);
    }
  }
}
