/*
 * Renders SVG icons embedded as assembly resources into Eto icons through the native resvg
 * library, returning null when the library is absent, the resource is not found, the text is not
 * SVG, or anything throws. The static constructor checks once whether the library file exists, and
 * FromSVGResource enters the render path only when that check succeeded. The nested SVG wrapper
 * owns the native options and parsed tree, renders into a pinned byte buffer and converts it to a
 * straight-alpha Eto bitmap. Each icon gets a normal frame and a double-scale frame.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Platform;

using Eto.Drawing;

namespace RhinoCodeEditor.Themes
{
  /// <summary>
  /// This is a substitute for GH_IconsSVGs which, unfortunately, is part of GH1 and not commonly available
  /// </summary>
  internal sealed class SVGIcons
  {
    internal const string RESVGLIB = "resvg_rhino.dll";

    /// <summary>
    /// Null when the platform cannot locate the library path, false when the path is found but no
    /// file is there; either way rendering is skipped.
    /// </summary>
    private static readonly bool? s_resvgExists;

    static SVGIcons()
    {
      if (RhinoCode.Platforms.TryGetAssemblyPath(RESVGLIB, out string resvgPath))
      {
        s_resvgExists = File.Exists(resvgPath);
      }
    }

    [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
    internal static extern IntPtr resvg_options_create();

    [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
    internal static extern void resvg_options_destroy(IntPtr opt);

    /// <summary>
    /// TryCreateSVG treats a return of 0 as success; the tree handle comes back through the ref
    /// argument.
    /// </summary>
    [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
    internal static extern int resvg_parse_tree_from_data(
        [MarshalAs(UnmanagedType.LPStr)]string data,
        IntPtr len,
        IntPtr options,
        ref IntPtr renderTree);

    [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
    internal static extern resvg_size resvg_get_image_size(IntPtr renderTree);

    [DllImport(RESVGLIB, CallingConvention = CallingConvention.Cdecl)]
    internal static extern void resvg_render(IntPtr renderTree, resvg_fit_to fit_to, uint width, uint height, IntPtr pixmap);

    /// <summary>
    /// These layouts must match the native structs exactly: sequential fields, 4-byte packing and a
    /// fixed 8-byte size.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4, Size = 8)]
    internal struct resvg_fit_to
    {
      public byte _fitToType;
      public float _value;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 4, Size = 8)]
    internal struct resvg_size
    {
      public float _width;
      public float _height;
    };


    public static Eto.Drawing.Icon FromSVGResource(string resourceId, int width, int height, Assembly assembly)
    {
      if (s_resvgExists.HasValue && s_resvgExists.Value)
      {
        try
        {
          var icon = GetFrameFromSVGResource(resourceId, width, height, assembly);
          return icon;
        }
        catch
        {
          // previous error handling should be enough, it's not expected this code
          // to fail.
        }
      }

      return null;
    }

    #region Render

    /// <summary>
    /// With positive sizes the frames are the exact size and double it, so 16 by 16 gives 16 by 16
    /// at scale 1 and 32 by 32 at scale 2; otherwise they come from the SVG's own size, half of it
    /// at scale 1 and full at scale 2.
    /// </summary>
    private static Icon GetFrameFromSVGResource(string resourceId, int width, int height, Assembly assembly)
    {
      using (Stream resource = assembly.GetManifestResourceStream(resourceId))
      {
        if (resource == null)
        {
          return null;
        }

        string svg = new StreamReader(resource).ReadToEnd();
        if (SVG.TryCreateSVG(svg, out var icon))
        {
          var frames = new List<IconFrame>();
          // The wrapper is disposed after both renders, so it must not be used past this block.
          using (icon)
          {
            if (width > 0 && height > 0)
            {
              var frame = icon.Render(width, height);
              if (frame != null) frames.Add(new IconFrame(1f, frame));

              var bigFrame = icon.Render(width * 2, height * 2);
              if (bigFrame != null) frames.Add(new IconFrame(2f, bigFrame));
            }
            else
            {
              var frame = icon.Render(0.5f);
              if (frame != null) frames.Add(new IconFrame(1f, frame));

              var bigFrame = icon.Render();
              if (bigFrame != null) frames.Add(new IconFrame(2f, bigFrame));
            }
          }

          // An Icon is built even when neither render produced a frame.
          return new Icon(frames);
        }
        return null;
      }
    }

    private class SVG : IDisposable
    {
      public int Width;
      public int Height;

      private const int AlphaShift = 24;
      private const int RedShift = 16;
      private const int GreenShift = 8;
      private const int BlueShift = 0;

      /// <summary>
      /// Both handles stay zero for Empty; a real instance takes the options handle from
      /// TryCreateSVG and releases it in Dispose.
      /// </summary>
      private readonly IntPtr _renderTree = IntPtr.Zero;
      private readonly IntPtr _options    = IntPtr.Zero;

      public static SVG Empty { get; } = new SVG();

      private SVG() {}

      private SVG(IntPtr tree, IntPtr options)
      {
        _renderTree = tree;
        _options    = options;

        var size    = resvg_get_image_size(tree);
        // The native size is in floats and is truncated here, so 23.9 becomes 23.
        Width  = (int)size._width;
        Height = (int)size._height;
      }

      public static bool TryCreateSVG(string svg, out SVG svgProxy)
      {
        // this is not an svg file, it must also have xmlns attribute to be a valid svg file
        if (string.IsNullOrWhiteSpace(svg) || svg.IndexOf("xmlns", StringComparison.OrdinalIgnoreCase) < 0)
        {
          svgProxy = Empty;
          return false;
        }

        // Options are created before parsing; on success they pass to the new instance, on failure
        // they are destroyed here.
        IntPtr options = resvg_options_create();
        IntPtr tree = IntPtr.Zero;
        // The length passed is the string's character count.
        if (resvg_parse_tree_from_data(svg, new IntPtr(svg.Length), options, ref tree) == 0)
        {
          svgProxy = new SVG(tree, options);
          return true;
        }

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
        // Scaled sizes truncate: with Width 23, Render(0.5f) asks for 11 pixels.
        return Render((int)(Width * scale), (int)(Height * scale));
      }

      public Bitmap Render(int width, int height)
      {
        // Four bytes per pixel, read back by CreateEtoBitmap as red, green, blue, alpha; a 16 by
        // 16 render needs 1024 bytes.
        byte[] bytes = new byte[width * height * 4];

        resvg_fit_to fit_to = new resvg_fit_to() { _fitToType = 1, _value = width };

        // The buffer is pinned so the native renderer writes to a fixed address; the handle is
        // freed right after the call, before the bytes are read.
        GCHandle gcHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
        IntPtr pBuffer = gcHandle.AddrOfPinnedObject();
        resvg_render(_renderTree, fit_to, (uint)width, (uint)height, pBuffer);
        gcHandle.Free();

        return CreateEtoBitmap(bytes, width, height);
      }

      public static unsafe Bitmap CreateEtoBitmap(byte[] pixmap, int width, int height)
      {
        if (pixmap == null)
          return null;

        // Source bytes are read in order while rows are written into the locked bitmap, advancing
        // the destination by ScanWidth per row because the locked row stride can be wider than
        // width times four.
        var bitmap = new Bitmap(new Size(width, height), PixelFormat.Format32bppRgba);

        using (var data = bitmap.Lock())
        {
          fixed (byte* pSrc = pixmap)
          {
            byte* pDst = (byte*)data.Data;
            byte* src = pSrc;
            for (int y = 0; y < height; y++)
            {
              int* p32 = (int*)pDst;
              for (int x = 0; x < width; x++)
              {
                float rU = (*src++) / 255f;
                float gU = (*src++) / 255f;
                float bU = (*src++) / 255f;
                float aU = (*src++) / 255f;

                // Zero alpha is skipped to avoid dividing by zero, so such pixels keep their
                // colour values. Example: bytes 64,0,0,128 give rU about 0.251 and aU about 0.502,
                // so rU becomes 0.5 and the stored red is 128 with alpha 128.
                if (aU > 0)
                {
                  // un-pre-multiply alpha
                  rU /= aU;
                  gU /= aU;
                  bU /= aU;
                }

                // Adding 0.5 before the byte cast rounds to nearest; the four bytes are then
                // packed as ARGB with the shift constants and passed through TranslateArgbToData,
                // which maps them to the bitmap's own pixel layout.
                byte r = (byte)((rU * 255.0f) + 0.5f);
                byte g = (byte)((gU * 255.0f) + 0.5f);
                byte b = (byte)((bU * 255.0f) + 0.5f);
                byte a = (byte)((aU * 255.0f) + 0.5f);

                *p32++ = data.TranslateArgbToData((b << BlueShift) |
                  (g << GreenShift) |
                  (r << RedShift) |
                  (a << AlphaShift));
              }

              pDst += data.ScanWidth;
            }
          }
        }

        return bitmap;
      }

      /// <summary>
      /// Releases the options handle taken at creation.
      /// </summary>
      public void Dispose()
      {
        resvg_options_destroy(_options);
      }
    }
    #endregion
  }
}
