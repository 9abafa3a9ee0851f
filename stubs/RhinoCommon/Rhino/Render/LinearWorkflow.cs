// Stand-in for the host's linear workflow (gamma) settings, kept with the render settings.
namespace Rhino.Render
{
  public class LinearWorkflow
  {
    public LinearWorkflow() { }
    /// <summary>The document's linear workflow settings (a copy of them).</summary>
    public LinearWorkflow(RhinoDoc doc)
    {
      var lw = doc?.RenderSettings.LinearWorkflow;
      if (lw == null) return;
      PreProcessColors = lw.PreProcessColors; PreProcessTextures = lw.PreProcessTextures; PreProcessGamma = lw.PreProcessGamma;
      PostProcessFrameBuffer = lw.PostProcessFrameBuffer; PostProcessGammaOn = lw.PostProcessGammaOn; PostProcessGamma = lw.PostProcessGamma;
    }
    public bool PreProcessColors { get; set; }
    public bool PreProcessTextures { get; set; }
    public float PreProcessGamma { get; set; } = 2.2f;
    public bool PostProcessFrameBuffer { get; set; }
    public bool PostProcessGammaOn { get; set; }
    public float PostProcessGamma { get; set; } = 2.2f;
  }
}
