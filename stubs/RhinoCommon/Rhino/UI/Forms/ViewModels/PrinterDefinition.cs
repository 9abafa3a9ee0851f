// Stand-in for the host print dialog's printer: the PDF writer, the image writer or a system printer.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.UI.Forms.ViewModels
{
  public class PrinterDefinition
  {
    public string Name { get; set; }
    public bool IsRhinoPdf { get; set; }
    public bool IsImagePrinter { get; set; }
    public bool IsThirdPartyPrinter => !IsRhinoPdf && !IsImagePrinter;
    public bool OpenAfterSave { get; set; }
    public bool IsPortraitOrientation { get; set; } = true;
    public double Dpi { get; set; } = 300;
    public double ScaleX { get; set; } = 1.0;
    public double ScaleY { get; set; } = 1.0;
    public List<RcPageSize> PageSizes { get; } = new List<RcPageSize>();
    public int SelectedPageSizeIndex { get; set; }
    public RcPageSize SelectedPageSize => PageSizes.ElementAtOrDefault(SelectedPageSizeIndex);
    public string SelectedPageDescription => SelectedPageSize?.Name ?? string.Empty;
    public string PrintableAreaDescription => SelectedPageSize == null ? string.Empty : string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.#} x {1:0.#} mm", SelectedPageSize.WidthMm, SelectedPageSize.HeightMm);
    public bool ShowHardwarePropertiesButton => IsThirdPartyPrinter;
    public bool ShowResolutionControls => !IsRhinoPdf;
  }
}
