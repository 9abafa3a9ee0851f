// Stand-in for the host's render content type ids.
using System;

namespace Rhino.Render
{
  public static class ContentUuids
  {
    public static Guid BasicMaterialType => new Guid("ba51ce00-ba51-ce00-ba51-ce00ba51ce00");
    public static Guid PhysicallyBasedMaterialType => new Guid("5a8d7b9b-cdc9-49de-8c16-2ef64fb097ab");
    public static Guid BasicEnvironmentType => new Guid("ba51ce00-ba51-ce00-ba51-ce00ba51ce01");
    public static Guid BitmapTextureType => new Guid("57e0ed08-1907-4529-b01b-0c4a441a0e47");
    public static Guid SimpleBitmapTextureType => new Guid("31ea2e93-1a56-4a10-a6d5-5ea7f9fc2c8d");
    public static Guid HDRTextureType => new Guid("0ba8e4b8-a4c7-4c2c-9b8a-0a3b8f5c5d41");
    public static Guid SingleColorTextureType => new Guid("b2b8f1d0-5d9f-4bb6-8b2d-1a6f1e5b6c0a");
    public static Guid GridTextureType => new Guid("1d9a7b6e-4c3b-4f5e-9a8d-7c6b5a4e3d21");
    public static Guid GradientTextureType => new Guid("c3e8d4f2-6a1b-4e9c-8d7f-2b5a9c1e3f40");
    public static Guid AddTextureType => new Guid("d4f9e5a3-7b2c-4fad-9e80-3c6b0d2f4a51");
    public static Guid PhysicalSkyTextureType => new Guid("a6e3e8f4-7b2c-4d1e-9f0a-8b7c6d5e4f32");
  }
}
