// Stand-in for the CAD host's advanced settings that plug-ins read through its native interop.
namespace Rhino.Runtime
{
  public enum AdvancedSetting
  {
    PDFLayerGroups = 3
  }
}
