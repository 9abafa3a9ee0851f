// Stand-in for the host's meshing settings: plain values.
namespace Rhino.Geometry
{
  public class MeshingParameters : System.IDisposable
  {
    public MeshingParameters() { }
    SubDDisplayParameters m_subd_display = new SubDDisplayParameters();
    /// <summary>A copy of the subdivision display settings these meshing settings carry.</summary>
    public SubDDisplayParameters SubDDisplayParameters() { return m_subd_display.Duplicate(); }
    public void SetSubDDisplayParameters(SubDDisplayParameters value) { if (value != null) m_subd_display = value.Duplicate(); }
    public MeshingParameters(MeshingParameters source) { if (source != null) foreach (var k in s_keys) GetType().GetProperty(k).SetValue(this, GetType().GetProperty(k).GetValue(source)); if (source != null) m_subd_display = source.m_subd_display.Duplicate(); }
    public static bool operator ==(MeshingParameters a, MeshingParameters b)
    {
      if (ReferenceEquals(a, b)) return true;
      if (a is null || b is null) return false;
      return a.ToEncodedString() == b.ToEncodedString();
    }
    public static bool operator !=(MeshingParameters a, MeshingParameters b) { return !(a == b); }
    public override bool Equals(object obj) { return obj is MeshingParameters m && this == m; }
    public override int GetHashCode() { return ToEncodedString().GetHashCode(); }
    /// <summary>
    /// This constructor only sets GridAmplification here, while in Rhino the density value drives a
    /// whole set of meshing settings.
    /// </summary>
    public MeshingParameters(double density) { GridAmplification = density; }
    public MeshingParameters(double density, double minimumEdgeLength) { GridAmplification = density; MinimumEdgeLength = minimumEdgeLength; }
    /// <summary>
    /// All five presets here give the same default values, while Rhino gives each its own settings.
    /// </summary>
    public static MeshingParameters Default => new MeshingParameters();
    public static MeshingParameters FastRenderMesh => new MeshingParameters();
    public static MeshingParameters QualityRenderMesh => new MeshingParameters();
    public static MeshingParameters Minimal => new MeshingParameters();
    public static MeshingParameters DefaultAnalysisMesh => new MeshingParameters();
    public double GridAmplification { get; set; } = 1.0;
    public double MinimumEdgeLength { get; set; } = 0.0001;
    public double MaximumEdgeLength { get; set; }
    public double Tolerance { get; set; }
    public double RelativeTolerance { get; set; }
    public double GridAngle { get; set; }
    public double RefineAngle { get; set; }
    public int GridMinCount { get; set; }
    public int GridMaxCount { get; set; }
    public bool SimplePlanes { get; set; }
    public bool JaggedSeams { get; set; }
    public bool Refine { get; set; } = true;
    public bool ComputeCurvature { get; set; }
    public bool ClosedObjectPostProcess { get; set; }
    public bool DoublePrecision { get; set; }
    public bool RefineGrid { get; set; } = true;
    public double GridAspectRatio { get; set; } = 6.0;
    public double MinimumTolerance { get; set; }
    public MeshingParameterTextureRange TextureRange { get; set; } = MeshingParameterTextureRange.PackedScaledNormalized;
    public static MeshingParameters Coarse => new MeshingParameters { GridAmplification = 0.0, GridMinCount = 16, RefineGrid = false, SimplePlanes = true };
    /// <summary>
    /// This does nothing here, while in Rhino disposing frees the native meshing settings the
    /// object wraps.
    /// </summary>
    public void Dispose() { }

    static readonly string[] s_keys = { "GridAmplification", "MinimumEdgeLength", "MaximumEdgeLength", "Tolerance", "RelativeTolerance", "GridAngle", "RefineAngle",
      "GridMinCount", "GridMaxCount", "SimplePlanes", "JaggedSeams", "Refine", "ComputeCurvature", "ClosedObjectPostProcess", "DoublePrecision", "RefineGrid", "GridAspectRatio", "MinimumTolerance", "TextureRange" };
    /// <summary>The settings as "name=value;" pairs.</summary>
    public string ToEncodedString()
    {
      var sb = new System.Text.StringBuilder();
      foreach (var k in s_keys)
        sb.Append(k).Append('=').Append(System.Convert.ToString(GetType().GetProperty(k).GetValue(this), System.Globalization.CultureInfo.InvariantCulture)).Append(';');
      return sb.ToString();
    }
    public static MeshingParameters FromEncodedString(string value)
    {
      if (string.IsNullOrEmpty(value)) return null;
      var mp = new MeshingParameters();
      foreach (var pair in value.Split(new[] { ';' }, System.StringSplitOptions.RemoveEmptyEntries))
      {
        int eq = pair.IndexOf('=');
        if (eq < 0) return null;
        var prop = typeof(MeshingParameters).GetProperty(pair.Substring(0, eq));
        if (prop == null || !prop.CanWrite) return null;
        var text = pair.Substring(eq + 1);
        object v = prop.PropertyType.IsEnum ? System.Enum.Parse(prop.PropertyType, text) : System.Convert.ChangeType(text, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture);
        prop.SetValue(mp, v);
      }
      return mp;
    }
  }
}
