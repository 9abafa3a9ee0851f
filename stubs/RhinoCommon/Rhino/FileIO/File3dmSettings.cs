// Stand-in for the settings (tolerances and units) of a model file held in memory.
namespace Rhino.FileIO
{
  public class File3dmSettings
  {
    public double ModelAbsoluteTolerance { get; set; } = 0.001;
    public double ModelAngleToleranceRadians { get; set; } = System.Math.PI / 180.0;
    public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
    internal readonly System.Collections.Generic.List<File3dmPlugInDetails> m_plugins = new System.Collections.Generic.List<File3dmPlugInDetails>();
    /// <summary>The plug-ins the file lists as loaded when it was saved.</summary>
    public System.Collections.Generic.IEnumerable<File3dmPlugInDetails> LoadedPlugIns() { return m_plugins.ToArray(); }
  }
}
