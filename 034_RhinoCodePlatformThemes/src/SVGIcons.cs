/*
 * Turns SVG text, usually read from an assembly's embedded resources, into multi-resolution Eto
 * icons by calling a native resvg library through P/Invoke. A static check records whether that
 * library's file exists, and icon creation returns false before any native call when it does not.
 * SVG.TryCreateSVG parses the text into a native render tree, TryCreateIcon renders it at two
 * scales into RGBA buffers, and CreateEtoBitmap un-premultiplies those pixels into Eto bitmaps
 * that become icon frames.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using Eto.Drawing;

using Rhino.Runtime.Code;

namespace RhinoCodePlatform.Themes;

static class SVGIcons
{
  /// <summary>
  /// Stays null when the platform cannot resolve a path for the library, which
  /// TryGetIconFromResource treats the same as false.
  /// </summary>
  static readonly bool? s_resvgExists;
  internal const string RESVGLIB = "resvg_rhino.dll";

  static SVGIcons()
  {
    if (RhinoCode.Platforms.TryGetAssemblyPath(RESVGLIB, out string path))
    {
      s_resvgExists = File.Exists(path);
    }
  }

  [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
  internal static extern IntPtr resvg_options_create();

  [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
  internal static extern void resvg_options_destroy(IntPtr opt);

  /// <summary>
  /// Size and Pack give a byte at offset 0 and the float at offset 4, eight bytes in all, so the
  /// struct can be passed by value to native code.
  /// </summary>
  [StructLayout(LayoutKind.Sequential, Size = 8, Pack = 4)]
  internal struct resvg_fit_to
  {
    public byte _fitToType;
    public float _value;
  }

  [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
  // int32_t resvg_parse_tree_from_data(const char *data,
  //  const size_t len,
  //  const resvg_options *opt,
  //  resvg_render_tree **tree);
  internal static extern int resvg_parse_tree_from_data(
    [MarshalAs(UnmanagedType.LPStr)] string data,
    IntPtr len,
    IntPtr options,
    ref IntPtr renderTree);

  [StructLayout(LayoutKind.Sequential, Size = 8, Pack = 4)]
  internal struct resvg_size
  {
    public float _width;
    public float _height;
  }

  // resvg_size resvg_get_image_size(const resvg_render_tree *tree);
  [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
  internal static extern resvg_size resvg_get_image_size(IntPtr renderTree);

  // void resvg_render(const resvg_render_tree *tree,
  //   const resvg_fit_to fit_to,
  //   const uint32_t width,
  //   const uint32_t height,
  //   unsigned char *pixmap);
  [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
  internal static extern void resvg_render(
    IntPtr renderTree,
    resvg_fit_to fit_to,
    uint width,
    uint height,
    IntPtr pixmap);

  public static bool TryGetIconFromResource(string resourceId, int width, int height, Assembly assembly, out Eto.Drawing.Icon icon)
  {
    icon = null;
    if (!s_resvgExists.HasValue || !s_resvgExists.Value)
      return false;

    // Convert the embedded resource buffer to an Eto icon
    using Stream stream = assembly.GetManifestResourceStream(resourceId);

    if (stream == null)
      return false;

    var reader = new StreamReader(stream);
    string svgString = reader.ReadToEnd();

    return TryCreateIcon(svgString, width, height, out icon);
  }

  /// <summary>
  /// Positive sizes give frames at width x height (scale 1) and double that (scale 2). Otherwise
  /// the SVG's own size is used, so a 32x32 drawing yields a 16x16 scale-1 frame and a 32x32
  /// scale-2 frame.
  /// </summary>
  static bool TryCreateIcon(string svgString, int width, int height, out Eto.Drawing.Icon icon)
  {
    icon = null;
    if (SVG.TryCreateSVG(svgString, out var svg))
    {
      List<IconFrame> frames = new List<IconFrame>();

      using (svg)
      {
        // Render all icons frames
        if (width > 0 && height > 0)
        {
          // Add single icon
          var frame1 = svg.Render(width, height);
          if (frame1 != null)
            frames.Add(new IconFrame(1, frame1));
          // Add double-size icon
          var frame2 = svg.Render(width * 2, height * 2);
          if (frame2 != null)
            frames.Add(new IconFrame(2, frame2));
        }
        else
        {
          // Add half-size icon
          var frame1 = svg.Render(0.5f);
          if (frame1 != null)
            frames.Add(new IconFrame(1, frame1));
          // Add single frame icon
          var frame2 = svg.Render();
          if (frame2 != null)
            frames.Add(new IconFrame(2, frame2));
        }
      }

      // Built from whatever frames rendered, even if that list is empty.
      icon = new Eto.Drawing.Icon(frames);
      return true;
    }

      return false;
  }

  sealed class SVG : IDisposable
  {
    /// <summary>
    /// Holds zero pointers and is handed out whenever parsing fails or is skipped.
    /// </summary>
    public static SVG Empty { get; } = new SVG();

    public int Width;
    public int Height;
    readonly IntPtr _renderTree = IntPtr.Zero;
    readonly IntPtr _options = IntPtr.Zero;

    const int AlphaShift = 24;
    const int RedShift = 16;
    const int GreenShift = 8;
    const int BlueShift = 0;
    SVG() { }

    SVG(IntPtr tree, IntPtr options)
    {
      _renderTree = tree;
      _options = options;

      var size = resvg_get_image_size(tree);
      // The float size is truncated, so 23.7 becomes 23.
      Width = (int)size._width;
      Height = (int)size._height;
    }

    public static bool TryCreateSVG(string svg, out SVG svgProxy)
    {
      // Text that is blank or has no xmlns anywhere, in any letter case, is rejected without
      // reaching the native parser.
      if (string.IsNullOrWhiteSpace(svg)
          || svg.IndexOf("xmlns", StringComparison.OrdinalIgnoreCase) < 0)
      {
        svgProxy = Empty;
        return false;
      }

      var options = resvg_options_create();
      IntPtr tree = IntPtr.Zero;
      // A zero result means success; the options handle then belongs to the new SVG and is
      // released by its Dispose.
      if (resvg_parse_tree_from_data(svg, new IntPtr(svg.Length), options, ref tree) == 0)
      {
        svgProxy = new SVG(tree, options);
        return true;
      }

      // On a failed parse nothing else owns the options, so they are destroyed here.
      resvg_options_destroy(options);
      svgProxy = Empty;
      return false;
    }

    public Bitmap Render()
    {
      return Render(Width, Height);
    }

    public Bitmap Render(float scale)
    {
      // Each scaled side is truncated: 33 * 0.5 gives 16.
      return Render((int)(Width * scale), (int)(Height * scale));
    }

    public Bitmap Render(int width, int height)
    {
      // Four bytes per pixel, rows packed with no padding; a 24x24 render needs 2304 bytes.
      var pixmap = new byte[width * height * 4];

      // The fit value carries only the target width.
      var fitTo = new resvg_fit_to()
      {
        _fitToType = 1 /* Size */,
        _value = width,
      };

      // Pinning keeps the garbage collector from moving the array while native code writes into
      // it; the handle is freed right after the render returns.
      GCHandle pinnedPixmap = GCHandle.Alloc(pixmap, GCHandleType.Pinned);
      var pixAddress = pinnedPixmap.AddrOfPinnedObject();

      resvg_render(_renderTree, fitTo, (uint)width, (uint)height, pixAddress);
      pinnedPixmap.Free();

      return CreateEtoBitmap(pixmap, width, height);
    }

    /// <summary>
    /// Returns null only for a null buffer.
    /// </summary>
    public static unsafe Bitmap CreateEtoBitmap(byte[] pixmap, int width, int height)
    {
      if (pixmap == null)
        return null;

      var image = new Bitmap(new Eto.Drawing.Size(width, height), PixelFormat.Format32bppRgba);
      using (var data = image.Lock())
      {
        fixed (byte* pin = pixmap)
        {
          var dest = (byte*)data.Data;
          var src = pin;

          for (int y = 0; y < height; y++)
          {
            // Each destination row is written as 32-bit words, one per pixel.
            int* destData = (int*)dest;

            for (int x = 0; x < width; x++)
            {
              // unmultiply and destructure into ARGB
              float r = *src++ / 255f;
              float g = *src++ / 255f;
              float b = *src++ / 255f;
              float a = *src++ / 255f;
              // Fully transparent pixels skip the division. Otherwise color is divided by alpha,
              // so red 64 at alpha 128 becomes 0.5 and then 128.
              if (a > 0)
              {
                r /= a;
                g /= a;
                b /= a;
              }

              // Adding 0.5 before the byte cast rounds to the nearest value instead of truncating.
              var r2 = (byte)((r * 255f) + .5f);
              var g2 = (byte)((g * 255f) + .5f);
              var b2 = (byte)((b * 255f) + .5f);
              var a2 = (byte)((a * 255f) + .5f);

              *destData = data.TranslateArgbToData(b2 | (g2 << GreenShift) | (r2 << RedShift) | (a2 << AlphaShift));

              destData++;
            }

            // Destination rows can be wider than width * 4 bytes, so the next row starts ScanWidth
            // bytes on, while the source pointer stays packed.
            dest += data.ScanWidth;
          }
        }
      }

      return image;
    }

    /// <summary>
    /// Frees only the options handle.
    /// </summary>
    public void Dispose()
    {
      resvg_options_destroy(_options);
    }
  }
}
