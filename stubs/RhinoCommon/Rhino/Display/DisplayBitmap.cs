// Stand-in for the host's display bitmap: holds the bitmap it was made from.
using System;

namespace Rhino.Display
{
  public class DisplayBitmap : IDisposable
  {
    public DisplayBitmap(System.Drawing.Bitmap bitmap) { Bitmap = bitmap; }
    public System.Drawing.Bitmap Bitmap { get; }
    public System.Drawing.Size Size => Bitmap == null ? System.Drawing.Size.Empty : Bitmap.Size;
    public void Dispose() { }
  }
}
