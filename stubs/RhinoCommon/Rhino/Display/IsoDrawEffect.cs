// Stand-in for the host's zebra/isophote effect settings (draw mode, bands, gap, direction).
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class IsoDrawEffect
  {
    readonly Color[] m_bands = { Color.Black, Color.White, Color.Red, Color.Yellow, Color.Green, Color.Cyan, Color.Blue, Color.Magenta };

    public IsoDrawMode DrawMode { get; set; } = IsoDrawMode.Stripes;
    public int Frequency { get; set; } = 10;
    public double GapSize { get; set; } = 0.5;
    public double Falloff { get; set; }
    public double RotationRadians { get; set; }
    public bool DiscardGap { get; set; }
    public Color GapColor { get; set; } = Color.White;
    public Vector3d Direction { get; set; } = Vector3d.ZAxis;
    public Point3d Point { get; set; } = Point3d.Origin;
    public int UsedBandColorCount { get; set; } = 1;
    public const int MaxBandColorCount = 8;

    public Color GetBandColor(int index) { return index >= 0 && index < m_bands.Length ? m_bands[index] : Color.Empty; }
    public void SetBandColor(int index, Color color) { if (index >= 0 && index < m_bands.Length) m_bands[index] = color; }

    internal IsoDrawEffect Duplicate()
    {
      var copy = new IsoDrawEffect { DrawMode = DrawMode, Frequency = Frequency, GapSize = GapSize, Falloff = Falloff, RotationRadians = RotationRadians, DiscardGap = DiscardGap, GapColor = GapColor, Direction = Direction, Point = Point, UsedBandColorCount = UsedBandColorCount };
      for (int i = 0; i < m_bands.Length; i++) copy.m_bands[i] = m_bands[i];
      return copy;
    }
  }
}
