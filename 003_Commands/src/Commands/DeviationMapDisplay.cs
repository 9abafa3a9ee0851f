using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands
{
  /// <summary>The whole map, as a single mesh: every measured face's mesh with its vertices colored by their deviation.</summary>
  sealed class DeviationMapDisplay : DeviationDisplay
  {
    readonly List<BrepDeviationMeasure> m_measures = new List<BrepDeviationMeasure>();

    Mesh m_map;
    int m_mapVersion;

    /// <summary>The map is built from the sampled meshes.</summary>
    public override void Configure(BrepDeviationOptions options)
    {
      options.SampleMesh = true;
    }

    public override bool DrawsMeasuresToFace => false;

    /// <summary>Keeps the measures whose mesh has one deviation per vertex; the map is built over those meshes only.</summary>
    public override void SetMeasures(BrepDeviationMeasure[] measures, bool toFace, Func<int, BrepDeviationSample, bool> keep)
    {
      m_measures.Clear();
      m_map = null;

      // This display reads only two things off a measurement: its mesh and one
      // deviation per vertex of it. A missing array, a null entry or a mesh whose
      // vertices and deviations do not correspond one for one is passed over.
      foreach (var measure in measures ?? new BrepDeviationMeasure[0])
      {
        // This check lets GetMap index the vertex deviations by vertex without a bounds test.
        if (measure != null && measure.Mesh != null && measure.Mesh.Vertices.Count == measure.VertexDeviations.Count)
          m_measures.Add(measure);
      }
    }

    /// <summary>The map for the current measurements, rebuilt only when the settings have changed.</summary>
    public Mesh GetMap(DeviationAnalysis analysis)
    {
      // Rebuilt when Version changes, since colors and thresholds feed the vertex colors.
      if (m_map != null && m_mapVersion == analysis.Version)
        return m_map;

      m_map = null;
      foreach (var measure in m_measures)
      {
        // Colored from the deviation at each vertex; a vertex without one is gray.
        var colors = new Color[measure.VertexDeviations.Count];
        for (int i = 0; i < colors.Length; i++)
          colors[i] = analysis.ColorOf(measure.VertexDeviations[i]);

        // Each mesh is duplicated so coloring and appending never change the measure's own mesh.
        var map = measure.Mesh.DuplicateMesh();
        map.VertexColors.SetColors(colors);

        if (m_map == null)
          m_map = map;
        else
          m_map.Append(map);
      }

      m_mapVersion = analysis.Version;
      return m_map;
    }

    public override BoundingBox GetBoundingBox(DeviationAnalysis analysis)
    {
      var bbox = BoundingBox.Empty;
      foreach (var measure in m_measures)
        bbox.Union(measure.Mesh.GetBoundingBox(false));
      return bbox;
    }

    public override void Draw(DisplayPipeline display, DeviationAnalysis analysis)
    {
      var map = GetMap(analysis);
      // Null when no measure was kept.
      if (map == null)
        return;

      // Drawn without depth testing, so the map shows over the surface.
      display.PushDepthTesting(false);
      display.DrawMeshFalseColors(map);
      // Pushed and popped as a pair so depth testing is restored for the rest of the pipeline.
      display.PopDepthTesting();
    }
  }
}
