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
    // The other built-in material and texture types (this stand-in's own ids).
    public static Guid AdvancedDotTextureType => new Guid("fef6160b-509a-5136-43ec-9e6de2992987");
    public static Guid BlendTextureType => new Guid("8198364b-9a8d-302c-de3a-c30e7ad19692");
    public static Guid CrossHatchBumpTexture => new Guid("d3a520a2-6109-cd8a-03ca-f3dc070f7e9e");
    public static Guid DotBumpTexture => new Guid("5506ab5f-118b-459d-4eee-345a3f088d4d");
    public static Guid DoubleSidedMaterialType => new Guid("b3c830ee-b223-5ba2-fff9-ff4739e036f3");
    public static Guid EmissionMaterialType => new Guid("3245b8ca-b169-1fa1-5626-30412e4280ae");
    public static Guid ExposureTextureType => new Guid("1c45271d-7766-4e5a-c927-2f3f32e8e093");
    public static Guid FBmTextureType => new Guid("5657646a-e183-73d7-3486-26911ed0eafe");
    public static Guid GemMaterialType => new Guid("f4bea0d3-5539-d13d-2e96-595b80931855");
    public static Guid GlassMaterialType => new Guid("b5d892d8-d096-c270-9830-ba6104c3565f");
    public static Guid GraniteTextureType => new Guid("e5c32fa6-1297-2d9c-9e6d-8c5aa1a22a07");
    public static Guid GritBumpTexture => new Guid("57eb2fcd-9d9e-6d0e-063c-8b3c527ee3b3");
    public static Guid HatchBumpTexture => new Guid("f3a2eb57-4fb4-f69e-6d49-53e7fedb84f3");
    public static Guid LeatherBumpTexture => new Guid("2df8650c-1ae5-1ae4-42fb-b0d1629fce11");
    public static Guid MarbleTextureType => new Guid("b173152e-478d-8059-b6ab-77097044a8d3");
    public static Guid MaskTextureType => new Guid("821af7fe-9e6d-a226-af68-c065c579ce90");
    public static Guid MetalMaterialType => new Guid("f65fd0d4-2500-ec7a-020e-12e3fecec4d9");
    public static Guid MultiplyTextureType => new Guid("ac6b61ed-5cd2-099f-30ea-47efdba3d676");
    public static Guid NoiseTextureType => new Guid("f769b58e-968c-8506-cb1e-7f9fcc46b914");
    public static Guid PaintMaterialType => new Guid("5239357a-7a09-bee0-81e3-be35b826e432");
    public static Guid PerlinMarbleTextureType => new Guid("63ce7602-7cc4-62ca-a4cc-d98d79d0fd12");
    public static Guid PerturbingTextureType => new Guid("269b3c7f-6913-5107-7de2-ae1c1c8e39d4");
    public static Guid PictureMaterialType => new Guid("d3861f00-6ae6-bc8d-cdf9-2036ddbdef3f");
    public static Guid PlasterMaterialType => new Guid("93b4490a-b48d-403d-ef70-6e84f46a6703");
    public static Guid PlasticMaterialType => new Guid("b7bc1373-4218-f832-a59b-0e3dd1e19832");
    public static Guid ResampleTextureType => new Guid("a5631daa-5e00-8516-b626-ed5431b2bdc0");
    public static Guid SpeckleBumpTexture => new Guid("39cfc41d-b956-f060-05cf-91ed90896ac8");
    public static Guid StuccoTextureType => new Guid("5091e4d8-3472-f2c2-f618-e63f1b4c1179");
    public static Guid Texture2DCheckerTextureType => new Guid("18217913-859c-4941-3bbe-6afff054ed95");
    public static Guid Texture3DCheckerTextureType => new Guid("b9c3981c-2f0e-2463-7a5e-641786223d3b");
    public static Guid TileTextureType => new Guid("ba49743f-e8fb-9269-2210-1620366a9647");
    public static Guid TurbulenceTextureType => new Guid("b695f584-b7a6-3e98-5109-8b1eb5521558");
    public static Guid V8BlendMaterialType => new Guid("165aab21-ee04-b74c-e663-cb8b60b80477");
    public static Guid WavesTextureType => new Guid("7d118720-40b0-d9d8-15d0-5ff8b0cdfcc1");
    public static Guid WoodTextureType => new Guid("6d988d8f-1a62-21b7-bc52-ea8ca4bc26e8");
  }
}
