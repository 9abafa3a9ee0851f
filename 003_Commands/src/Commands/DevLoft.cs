using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.ApplicationSettings;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
  /// <summary>
  /// Holds two rails and a list of ruling parameter pairs (X on Rail0, Y on Rail1); fixed rulings
  /// are user pins and the free rulings are derived between them.
  /// </summary>
  public class DevLoft
  {
    public enum SpacingType
    {
        Params = 0,
        Lengths = 1
    }
    /// <summary>
    /// Changing the spacing, density or either rail clears m_rulings so the Rulings getter rebuilds
    /// them lazily.
    /// </summary>
    private SpacingType m_spacing_type = SpacingType.Lengths;

    NurbsCurve m_rail0 = null;
    NurbsCurve m_rail1 = null;

    public NurbsCurve Rail0
    {
      set
      {
        if (m_rail0 == value)
          return;
        m_rail0 = value;
        m_rulings.Clear();
      }
      get
      {
        return m_rail0;
      }
    }
    public NurbsCurve Rail1
    {
      set
      {
        if (m_rail1 == value)
          return;
        m_rail1 = value;
        m_rulings.Clear();
      }
      get
      {
        return m_rail1;
      }
    }

    public SpacingType Spacing
    {
      set
      {
        if (value == m_spacing_type) return;
        m_spacing_type = value;
        m_rulings.Clear();
      }
      get
      {
        return m_spacing_type;
      }
    }

    // This adds a fixed ruling that will be drawn and snapped to while the m_rulings will move for good looks.
    public int AddFixedRuling(double t0, double t1)
    {
      // With fewer than two pins the pin is simply appended, so its position in the sorted
      // order is not checked.
      if (m_fixed_rulings.Count < 2) // initial state
      {
        m_fixed_rulings.Add(new Point2d(t0, t1));
        m_rulings.Clear();
        return m_fixed_rulings.Count - 1;
      }

      // Find where to put it. Slow but meh.
      if (t0 < m_fixed_rulings[0].X && t1 < m_fixed_rulings[0].Y) // << CAN BE ZERO OR CLOSE TO IT FOR ONE SIDE!!!!! << DOES SOMETHING SMART FOR OUTWARDS <<
      {
        m_fixed_rulings.Insert(0, new Point2d(t0, t1));
        m_rulings.Clear();
        return 0;
      }
      if (t0 > m_fixed_rulings[m_fixed_rulings.Count - 1].X && t1 > m_fixed_rulings[m_fixed_rulings.Count - 1].Y) // << CAN BE ZERO OR CLOSE TO IT FOR ONE SIDE!!!!! << DOES SOMETHING SMART FOR OUTWARDS <<
      {
        m_fixed_rulings.Add(new Point2d(t0, t1));
        m_rulings.Clear();
        return m_fixed_rulings.Count - 1;
      }

      // The pin must fall strictly inside a gap on both rails, kept 1% of the gap width away from
      // each neighbour; e.g. a gap from 2.0 to 4.0 accepts only 2.02 < t < 3.98.
      for (int i = 1; i < m_fixed_rulings.Count; ++i)
      {
        double dx = (m_fixed_rulings[i].X - m_fixed_rulings[i - 1].X) * 0.01;
        double dy = (m_fixed_rulings[i].Y - m_fixed_rulings[i - 1].Y) * 0.01;
        if (t0 > m_fixed_rulings[i - 1].X + dx && t0 < m_fixed_rulings[i].X - dx
         && t1 > m_fixed_rulings[i - 1].Y + dy && t1 < m_fixed_rulings[i].Y - dy) // nudge so that we don't get a mess, also handles zero case which is a nice mode but we should at least display a warining and make everything two mm long or something.
        {
          m_fixed_rulings.Insert(i, new Point2d(t0, t1));
          m_rulings.Clear();
          return i;
        }
      }

      // -1 means the pin would cross or touch existing pins and was not added.
      return -1;
    }

    public void SetFixedRuling(int idx, double t0, double t1)
    {
      // The index is checked against the fixed list.
      if (idx >= m_fixed_rulings.Count) return;
      if (m_fixed_rulings.Count < 2)
      {
        m_fixed_rulings[idx] = new Point2d(t0, t1);
        m_rulings.Clear();
        return;
      }

      // Clamp into each rail domain so the re-added pin stays on its curve.
      Interval intv0 = Rail0.Domain;
      Interval intv1 = Rail1.Domain;
      if (t0 < intv0.Min) t0 = intv0.Min;
      if (t0 > intv0.Max) t0 = intv0.Max;
      if (t1 < intv1.Min) t1 = intv1.Min;
      if (t1 > intv1.Max) t1 = intv1.Max;

      for (int i = 0; i < m_fixed_rulings.Count; ++i)
      {
        if (i == idx) continue;

        // Reject a move that would put the pin on the other side of another pin on just one rail,
        // since that would cross rulings.
        if (t0 <= m_fixed_rulings[i].X && t1 >= m_fixed_rulings[i].Y) return;
        if (t0 >= m_fixed_rulings[i].X && t1 <= m_fixed_rulings[i].Y) return;
      }

      // Then remove and re-add it and it'll get resorted and snapped.
      m_fixed_rulings.RemoveAt(idx);
      // The result of this re-add is not checked, so if the clamped point falls inside a 1% margin
      // the pin is removed and not restored.
      AddFixedRuling(t0, t1);
    }

    List<Point2d> m_fixed_rulings = new List<Point2d>();
    public List<Point2d> FixedRulings
    {
      get
      {
        // With fewer than two pins the list is reset to the two rail ends, and null is returned
        // when a rail is missing.
        if (m_fixed_rulings.Count < 2)
        {
          m_fixed_rulings.Clear();
          if (m_rail0 == null || m_rail1 == null)
            return null;
          m_fixed_rulings.Add(new Point2d(m_rail0.Domain.Min, m_rail1.Domain.Min));
          m_fixed_rulings.Add(new Point2d(m_rail0.Domain.Max, m_rail1.Domain.Max));
        }
        return m_fixed_rulings;
      }
    }

    int m_density = 3; // The number of extra divisions added. 0 divisions means just one span with 2 inset points.
    List<Point2d> m_rulings = new List<Point2d>();
    List<Surface> m_surfaces = new List<Surface>();
    public void ReplaceRulings(List<Point2d> rulings)
    {
      // More than 2, otherwise we'll just take an interpolation when that is always what the untwisting goes back to?
      if (rulings.Count() > 2) 
      {
        m_rulings.Clear();
        m_rulings = rulings.ToList();
      }
    }
    public void RebuildRulings(int density)
    {
      if (m_rail0 == null || m_rail1 == null) return;

      if (m_rulings == null)
        m_rulings = new List<Point2d>();
      m_rulings.Clear();

      // Makes sure there are end pins to span between.
      if (m_fixed_rulings.Count < 2) // Default span when no user rulings.
      {
        AddFixedRuling(m_rail0.Domain.Min, m_rail1.Domain.Min);
        AddFixedRuling(m_rail0.Domain.Max, m_rail1.Domain.Max);
      }

      // The totals are arc lengths or domain lengths, according to the spacing mode.
      double r0_length = m_spacing_type == SpacingType.Lengths ? m_rail0.GetLength() : m_rail0.Domain.Length;
      double r1_length = m_spacing_type == SpacingType.Lengths ? m_rail1.GetLength() : m_rail1.Domain.Length;
      m_rulings.Add(m_fixed_rulings[0]);

      for (int i = 1; i < m_fixed_rulings.Count; i++)
      {
        Interval i0 = new Interval(m_fixed_rulings[i - 1].X, m_fixed_rulings[i].X);
        Interval i1 = new Interval(m_fixed_rulings[i - 1].Y, m_fixed_rulings[i].Y);

        if (m_spacing_type == SpacingType.Lengths)
        {
          double length0 = m_rail0.GetLength(i0);
          double length1 = m_rail1.GetLength(i1);
          // When there's just 2, be literal and just the density.
          int segments = m_fixed_rulings.Count > 2 ? (int)((double)density * ((length0 + length1) / (r0_length + r1_length))) : density;
          double segment_length0 = length0 / segments;
          double segment_length1 = length1 / segments;

          // rail lengths seem stupidly slow and stateless :-(
          double cur_length0 = m_rail0.GetLength(new Interval(m_rail0.Domain.Min, m_fixed_rulings[i - 1].X));
          double cur_length1 = m_rail1.GetLength(new Interval(m_rail1.Domain.Min, m_fixed_rulings[i - 1].Y));
          for (int j = 1; j < segments; j++)
          {
            cur_length0 += segment_length0;
            cur_length1 += segment_length1;
            double np0;
            m_rail0.LengthParameter(cur_length0, out np0);
            double np1;
            m_rail1.LengthParameter(cur_length1, out np1);
            Point2d new_pt = new Point2d(np0, np1);
            // Only rulings that move forward on both rails are kept, so the list stays strictly
            // increasing in X and Y.
            if (m_rulings.Last().X < new_pt.X && m_rulings.Last().Y < new_pt.Y) // A filter to just get a pretty uniform gradient generally, it causes problems if it's draw backwards.
              m_rulings.Add(new_pt);
          }
        }
        else
        {
          double length0 = i0.Length;
          double length1 = i1.Length;
          int segments = m_fixed_rulings.Count > 2 ? (int)((double)density * ((length0 + length1) / (r0_length + r1_length))) : density;
          double segment_length0 = length0 / segments;
          double segment_length1 = length1 / segments;

          double cur_length0 = m_fixed_rulings[i - 1].X;
          double cur_length1 = m_fixed_rulings[i - 1].Y;

          for (int j = 1; j < segments; j++)
          {
            cur_length0 += segment_length0;
            cur_length1 += segment_length1;
            Point2d new_pt = new Point2d(cur_length0, cur_length1);
            if (m_rulings.Last().X < new_pt.X && m_rulings.Last().Y < new_pt.Y) // A filter to just get a pretty uniform gradient generally, it causes problems if it's draw backwards.
              m_rulings.Add(new Point2d(cur_length0, cur_length1));
          }
        }

        // Each pin is always kept, even where nothing was added before it.
        m_rulings.Add(m_fixed_rulings[i]);
      }
    }
    public int Density
    {
      set
      {
        // Density is at least 1.
        if (value < 1) value = 1;
        if (value == m_density)
          return;
        m_density = value;
        m_rulings.Clear();
      }
      get
      {
        return m_density;
      }
    }
    public List<Point2d> Rulings
    {
      get
      {
        if (m_rulings == null || m_rulings.Count < 1)
          RebuildRulings(m_density);
        return m_rulings;
      }
    }


    public static double CalcRulingTwist(Rhino.Geometry.NurbsCurve rail0, Rhino.Geometry.NurbsCurve rail1, double t0, double t1)
    {
      // Returns the dot product of the two in-plane directions at the ruling ends, or -1 when it
      // cannot be found; values close to 1 mean little twist.
      double kink = -1.0; // 0.0 >= - 1.0 for (0.0 <= a <= 180.0)
      if (rail0 == null || rail1 == null)
        return kink;

      Plane m_plane0;
      Plane m_plane1;
      if (rail0.FrameAt(t0, out m_plane0) && rail1.FrameAt(t1, out m_plane1))
      {
        Vector3d v_ruling = m_plane1.Origin - m_plane0.Origin;
        // Unitize fails when the rail points coincide, and kink then stays -1.
        if (v_ruling.Unitize())
        {
          Vector3d v_in0 = Vector3d.CrossProduct(v_ruling, m_plane0.Normal);
          Vector3d v_in1 = Vector3d.CrossProduct(v_ruling, m_plane1.Normal);
          kink = v_in0 * v_in1;
        }
      }

      return kink;
    }
  }
}
