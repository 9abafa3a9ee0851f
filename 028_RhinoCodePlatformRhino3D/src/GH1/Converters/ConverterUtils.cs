using System.Drawing.Imaging;
using System.IO;
using System.Linq;

using Grasshopper.Kernel;

using Rhino.Runtime.Code.Display;

namespace RhinoCodePlatform.Rhino3D.GH1.Converters
{
  /// <summary>
  /// What a converter shows of the Grasshopper parameter it stands for: its icon and description.
  /// </summary>
  public static class ConverterUtils
  {
    /// <summary>
    /// The named svg icon among this assembly's resources, else the parameter's own icon.
    /// </summary>
    public static ImageSet GetParamImage(IGH_Param param, string icon)
    {
      if (!string.IsNullOrEmpty(icon))
      {
        var assembly = typeof(ConverterUtils).Assembly;
        var name = assembly.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith(icon + ".svg"));
        if (name is not null)
        {
          using var reader = new StreamReader(assembly.GetManifestResourceStream(name));
          return new ImageSet(new Svg(reader.ReadToEnd()));
        }
      }

      if (param.Icon_24x24 is System.Drawing.Bitmap bitmap)
      {
        using var stream = new MemoryStream();
        bitmap.Save(stream, ImageFormat.Png);
        return new ImageSet(new Bitmap(stream.ToArray(), bitmap.Width));
      }

      return ImageSet.Empty;
    }

    public static string GetParamDescription(IGH_Param param) => param.Description;
  }
}
