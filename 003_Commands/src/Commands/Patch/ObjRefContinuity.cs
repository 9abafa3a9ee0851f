/*
 * Pairs a Rhino object reference with its object type and a patch continuity, and keeps that
 * continuity within what the reference's kind allows. The factory methods fix the type, and the
 * Curve factory first turns any non-Internal request for a non-edge reference into G0. The private
 * constructor then routes the value through the Continuity setter, which drops any value
 * CanHaveContinuity rejects. NextContinuity and PrevContinuity only compute the neighbouring value
 * in a per-kind cycle. A caller assigns that value back through Continuity, which raises
 * PropertyChanged, and DuplicateRefresh rebuilds the reference from its document, object id and
 * component index.
 */
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.Patch
{
  class ObjRefContinuity : INotifyPropertyChanged, IAssemblyRestrictedObject
  {
    PatchContinuity _continuity;

    public static ObjRefContinuity Curve(ObjRef oRef, PatchContinuity continuity = PatchContinuity.Internal)
    {
      // A non-edge curve may only be Internal or G0, so G1 or G2 on a loose curve is stored as G0.
      // A component index that is set but of another kind still fails the setter check.
      if (oRef.GeometryComponentIndex.ComponentIndexType != ComponentIndexType.BrepEdge && continuity != PatchContinuity.Internal)
        continuity = PatchContinuity.G0;
      return new ObjRefContinuity(oRef, ObjectType.Curve, continuity);
    }
    public static ObjRefContinuity Point(ObjRef oRef)
    {
      return new ObjRefContinuity(oRef, ObjectType.Point, PatchContinuity.Internal);
    }
    public static ObjRefContinuity Mesh(ObjRef oRef, PatchContinuity continuity = PatchContinuity.Internal)
    {
      return new ObjRefContinuity(oRef, ObjectType.Mesh, continuity);
    }
    public static ObjRefContinuity PointCloud(ObjRef oRef)
    {
      return new ObjRefContinuity(oRef, ObjectType.PointSet, PatchContinuity.Internal);
    }
    public static ObjRefContinuity Item(ObjRef oRef, ObjectType type, PatchContinuity continuity)
    {
      return new ObjRefContinuity(oRef, type, continuity);
    }

    public Interval Domain { get; set; } = Interval.Unset;

    private ObjRefContinuity(ObjRef oRef, ObjectType type, PatchContinuity continuity)
    {
      ObjRef = oRef;
      Type = type;
      // Assigned after ObjRef and Type because the setter reads both. A rejected value, such as
      // the default Internal on a brep edge, leaves the field at the enum's default.
      Continuity = continuity;
    }

    public ObjectType Type { get; }
    public ObjRef ObjRef { get; }

    /// <summary>
    /// A curve with no component index accepts only Internal or G0, and a brep edge accepts
    /// anything but Internal. Points, meshes and point sets accept any value, and every other case
    /// accepts nothing, including a null ObjRef and a curve with another component type.
    /// </summary>
    internal bool CanHaveContinuity(PatchContinuity value)
    {
      if (ObjRef is null)
        return false;
      if (Type == ObjectType.Curve)
      {
        if (ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
        {
          if (ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
            return value != PatchContinuity.Internal;
        }
        else
        {
          if (value == PatchContinuity.Internal || value == PatchContinuity.G0)
            return true;
        }
      }
      else if (Type == ObjectType.Point)
        return true;
      else if (Type == ObjectType.Mesh)
        return true;
      else if (Type == ObjectType.PointSet)
        return true;

      return false;
    }

    public PatchContinuity Continuity
    {
      get { return _continuity; }
      set
      {
        // Values the reference cannot take are ignored without notice. Every accepted value raises
        // PropertyChanged, even when it equals the current one.
        if (CanHaveContinuity(value))
        {
          _continuity = value;
          RaisePropertyChanged();
        }
      }
    }

    /// <summary>
    /// Computes the next value without storing it. A brep edge cycles G0, G1, G2 and back to G0,
    /// and any other value goes to G1. A loose curve or a mesh toggles between G0 and Internal,
    /// sending anything else to Internal. Points and point sets give Internal, and all remaining
    /// cases return the current value unchanged.
    /// </summary>
    public PatchContinuity NextContinuity
    {
      get
      {
        var continuity = _continuity;
        if (!(ObjRef is null))
        {
          if (Type == ObjectType.Curve)
          {
            if (ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
            {
              if (ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
                switch (continuity)
                {
                  case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.G1; break;
                  case var _ when continuity == PatchContinuity.G1: continuity = PatchContinuity.G2; break;
                  case var _ when continuity == PatchContinuity.G2: continuity = PatchContinuity.G0; break;
                  default: continuity = PatchContinuity.G1; break;
                }
            }
            else
            {
              switch (continuity)
              {
                case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.Internal; break;
                case var _ when continuity == PatchContinuity.Internal: continuity = PatchContinuity.G0; break;
                default: continuity = PatchContinuity.Internal; break;
              }
            }
          }
          else if (Type == ObjectType.Point || Type == ObjectType.PointSet)
            continuity = PatchContinuity.Internal;
          else if (Type == ObjectType.Mesh)
          {
            switch (continuity)
            {
              case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.Internal; break;
              case var _ when continuity == PatchContinuity.Internal: continuity = PatchContinuity.G0; break;
              case var _ when continuity == PatchContinuity.G1: 
              case var _ when continuity == PatchContinuity.G2: 
              default: continuity = PatchContinuity.Internal; break;
            }
          }
        }

        return continuity;
      }
    }

    /// <summary>
    /// Steps backwards: a brep edge goes from G0 to G2, G2 to G1 and G1 to G0, and any other value
    /// goes to G1. The other kinds match NextContinuity, since a two-value toggle is its own
    /// reverse.
    /// </summary>
    public PatchContinuity PrevContinuity
    {
      get
      {
        var continuity = _continuity;
        if (!(ObjRef is null))
        {
          if (Type == ObjectType.Curve)
          {
            if (ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
            {
              if (ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
                switch (continuity)
                {
                  case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.G2; break;
                  case var _ when continuity == PatchContinuity.G1: continuity = PatchContinuity.G0; break;
                  case var _ when continuity == PatchContinuity.G2: continuity = PatchContinuity.G1; break;
                  default: continuity = PatchContinuity.G1; break;
                }
            }
            else
            {
              switch (continuity)
              {
                case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.Internal; break;
                case var _ when continuity == PatchContinuity.Internal: continuity = PatchContinuity.G0; break;
                default: continuity = PatchContinuity.Internal; break;
              }
            }
          }
          else if (Type == ObjectType.Point || Type == ObjectType.PointSet)
            continuity = PatchContinuity.Internal;
          else if (Type == ObjectType.Mesh)
          {
            switch (continuity)
            {
              case var _ when continuity == PatchContinuity.G0: continuity = PatchContinuity.Internal; break;
              case var _ when continuity == PatchContinuity.Internal: continuity = PatchContinuity.G0; break;
              case var _ when continuity == PatchContinuity.G1:
              case var _ when continuity == PatchContinuity.G2:
              default: continuity = PatchContinuity.Internal; break;
            }
          }
        }
        return continuity;
      }
    }

    /// <summary>
    /// Combines the same three values in the same way as ObjRefComparer, so an item hashes like its
    /// ObjRef.
    /// </summary>
    public override int GetHashCode()
    {
      return (int)(ObjRef.Document.RuntimeSerialNumber ^ ObjRef.ObjectId.GetHashCode() ^ ObjRef.GeometryComponentIndex.GetHashCode());
    }
    /// <summary>
    /// Rebinds to the same object id and component index in the reference's document, or in doc
    /// when that document is null. Type and Continuity are kept, but the copy starts with no
    /// PropertyChanged subscribers and an unset Domain.
    /// </summary>
    internal ObjRefContinuity DuplicateRefresh(RhinoDoc doc)
    {
      return Item(new ObjRef(ObjRef.Document ?? doc, ObjRef.ObjectId, ObjRef.GeometryComponentIndex), Type, Continuity);
    }

    #region PropertyChanged Stuff
    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// CallerMemberName supplies the caller's name, so the Continuity setter announces a change of
    /// Continuity.
    /// </summary>
    protected void RaisePropertyChanged([CallerMemberName] string name = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
    #endregion

    public bool Editable()
    {
      return true;
    }
  }
}
