// Stand-in for the host's render content style flags (what a content shows in its editors).
using System;

namespace Rhino.Render
{
  [Flags]
  public enum RenderContentStyles
  {
    None = 0,
    TextureSummary = 0x0001,
    QuickPreview = 0x0002,
    PreviewCache = 0x0004,
    ProgressivePreview = 0x0008,
    LocalTextureMapping = 0x0010,
    GraphDisplay = 0x0020,
    Adjustment = 0x0080,
    Fields = 0x0100,
    NameTypeSection = 0x0200,
    ModalEditing = 0x0400,
    DynamicFields = 0x0800,
    NoFile = 0x1000,
    LocalMapping = LocalTextureMapping,
    StandardPageFlowTexture = 0x2000
  }
}
