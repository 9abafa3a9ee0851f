// Stand-in for the host's plug-in defined set of grips on an object: it keeps its grips in order
// and answers the owner queries through its overrides.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.DocObjects.Custom
{
  public class CustomObjectGrips
  {
    static readonly Dictionary<Type, TurnOnGripsEventHandler> g_enablers = new Dictionary<Type, TurnOnGripsEventHandler>();
    readonly List<CustomGripObject> m_grips = new List<CustomGripObject>();

    public CustomObjectGrips() : this(ObjectGripsType.Custom) { }
    public CustomObjectGrips(ObjectGripsType gripsType) { GripsType = gripsType; }

    /// <summary>Registers the callback that turns these grips on again, keyed by the grips' class.</summary>
    public static void RegisterGripsEnabler(TurnOnGripsEventHandler enabler, Type customGripsType)
    {
      if (enabler == null || customGripsType == null) return;
      g_enablers[customGripsType] = enabler;
    }
    internal static TurnOnGripsEventHandler GripsEnabler(Type customGripsType)
    {
      g_enablers.TryGetValue(customGripsType, out var e);
      return e;
    }

    public ObjectGripsType GripsType { get; }
    /// <summary>The object the grips are on, once enabled.</summary>
    public RhinoObject OwnerObject { get; internal set; }
    public int GripCount => m_grips.Count;
    public CustomGripObject Grip(int index) { return index >= 0 && index < m_grips.Count ? m_grips[index] : null; }
    /// <summary>Adds a grip at the end; its index is its place in the list.</summary>
    public void AddGrip(CustomGripObject grip)
    {
      if (grip == null) return;
      grip.Index = m_grips.Count;
      grip.Owner = this;
      if (OwnerObject != null) grip.OwnerId = OwnerObject.Id;
      m_grips.Add(grip);
    }
    public bool GripsMoved { get { foreach (var g in m_grips) if (g.Moved) return true; return false; } }

    protected virtual NurbsSurface NurbsSurface() { return null; }
    protected virtual GripObject NurbsSurfaceGrip(int i, int j) { return null; }
    protected virtual NurbsCurve NurbsCurve() { return null; }
    protected virtual GripObject NurbsCurveGrip(int i) { return null; }
    protected virtual GripObject NeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap) { return null; }
    /// <summary>The object's geometry after the grips moved, or null when nothing changed.</summary>
    protected virtual GeometryBase NewGeometry() { return null; }

    internal NurbsSurface OwnerNurbsSurface() { return NurbsSurface(); }
    internal NurbsCurve OwnerNurbsCurve() { return NurbsCurve(); }
    internal GripObject OwnerNeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap) { return NeighborGrip(gripIndex, dr, ds, dt, wrap); }
    internal GeometryBase OwnerNewGeometry() { return NewGeometry(); }
  }
}
