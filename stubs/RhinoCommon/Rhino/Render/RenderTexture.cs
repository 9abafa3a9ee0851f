// Stand-in for the host's render texture: fields and children; its pixels are not evaluated.
using System;

namespace Rhino.Render
{
  public abstract class RenderTexture : RenderContent
  {
    public enum TextureGeneration { Allow = 0, Disallow = 1, Skip = 2 }
    [Flags]
    public enum TextureEvaluatorFlags { Normal = 0, DisableFiltering = 1, DisableLocalMapping = 2, DisableAdjustment = 4, DisableProjectionChange = 8 }

    protected RenderTexture() { }
    internal override string Kind => "texture";

    /// <summary>The file of a bitmap texture (field "filename"), or null.</summary>
    public string Filename
    {
      get { return Fields.TryGetValue("filename", out string f) ? f : null; }
      set { Fields.Set("filename", value ?? string.Empty); }
    }
    public bool SetFilename(string filename, RhinoDoc doc, ChangeContexts cc) { Fields.Set("filename", filename ?? string.Empty, cc); return true; }

    public static RenderTexture NewBitmapTexture(string filename, RhinoDoc doc)
    {
      var t = new BasicRenderTexture { Name = System.IO.Path.GetFileNameWithoutExtension(filename ?? string.Empty) };
      t.Fields.Set("filename", filename ?? string.Empty);
      return t;
    }
  }
}
