// Stand-in for the host's notice that a render preview job finished: its signature and image.
using System;
using System.Drawing;

namespace Rhino.Render
{
  public class PreviewRenderedEventArgs : EventArgs
  {
    public PreviewRenderedEventArgs(PreviewJobSignature signature, Bitmap bitmap) { PreviewJobSignature = signature; Bitmap = bitmap; }
    public PreviewJobSignature PreviewJobSignature { get; }
    public Bitmap Bitmap { get; }
  }
}
