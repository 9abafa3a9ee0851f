// Stand-in for the host's own panel ids.
using System;

namespace Rhino.UI
{
  public static class PanelIds
  {
    public static Guid Layers => new Guid("3610bf83-047d-4f7f-93fd-163ea305b493");
    public static Guid ObjectProperties => new Guid("34ffb674-c504-49d9-9fcd-99cc811dcd65");
    public static Guid Display => new Guid("b68e9e9f-c79c-473c-a7ef-84c1c7ed8e6b");
    public static Guid Help => new Guid("7a5a4e1e-2d8e-4e7b-8e5b-7b0f8b44c2a1");
    public static Guid Materials => new Guid("6df2a854-f6ab-4bb8-9d5a-2e1d7c4d5b2c");
    public static Guid Libraries => new Guid("b70a4973-99ca-40c0-b2b2-f1f6b21e4b86");
    public static Guid Notes => new Guid("1d3d1785-2332-428b-a338-e0b5f18ef6a4");
    public static Guid Environment => new Guid("0b4c2a63-4f7d-4e51-9f14-2c4d8d27a6b1");
    public static Guid Texture => new Guid("8d1b0a52-7c55-4cf6-a7a2-5b3e4c1f9e07");
    public static Guid LightManager => new Guid("86777b3d-3d68-4965-84f8-9e01ef51c4e6");
    public static Guid Layouts => new Guid("87fbd7ad-e4bb-49e9-9a1d-4c6d4d3a1d0f");
    public static Guid NamedViews => new Guid("0a8d5b0e-2e0a-4a8d-bb6a-0a1f0f6c9e63");
  }
}
