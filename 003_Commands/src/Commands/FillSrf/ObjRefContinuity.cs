using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.FillSrf
{
  /// <summary>
  /// One fill input: a reference, the kind of geometry it is, and how the surface must join it.
  /// </summary>
  internal class ObjRefContinuity : INotifyPropertyChanged, IAssemblyRestrictedObject
  {
    private FillSrfContinuity _continuity;

    public static ObjRefContinuity Curve(ObjRef oRef, FillSrfContinuity continuity = FillSrfContinuity.Internal)
    {
      return new ObjRefContinuity(oRef, ObjectType.Curve, continuity);
    }

    public static ObjRefContinuity Point(ObjRef oRef)
    {
      return new ObjRefContinuity(oRef, ObjectType.Point, FillSrfContinuity.Internal);
    }

    public static ObjRefContinuity Item(ObjRef oRef, ObjectType type, FillSrfContinuity continuity)
    {
      return new ObjRefContinuity(oRef, type, continuity);
    }

    private ObjRefContinuity(ObjRef oRef, ObjectType type, FillSrfContinuity continuity)
    {
      ObjRef = oRef;
      Type = type;
      _continuity = continuity;
    }

    public ObjectType Type { get; }

    public ObjRef ObjRef { get; }

    /// <summary>
    /// The part of the curve used; stays Unset (the whole curve) until a caller assigns a range.
    /// </summary>
    public Interval Domain { get; set; } = Interval.Unset;

    /// <summary>
    /// Brep edges allow G0, G1 and G2; other curves allow Internal and G0; points only Internal.
    /// </summary>
    internal bool CanHaveContinuity(FillSrfContinuity value)
    {
      if (ObjRef is null)
        return false;
      if (Type == ObjectType.Curve)
      {
        if (ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
          return value != FillSrfContinuity.Internal;
        return value == FillSrfContinuity.Internal || value == FillSrfContinuity.G0;
      }
      if (Type == ObjectType.Point)
        return value == FillSrfContinuity.Internal;
      return false;
    }

    public FillSrfContinuity Continuity
    {
      get => _continuity;
      set
      {
        if (_continuity != value)
        {
          _continuity = value;
          RaisePropertyChanged();
        }
      }
    }

    /// <summary>
    /// The value a forward toggle gives: edges cycle G0, G1, G2; other curves swap Internal and G0;
    /// points stay Internal.
    /// </summary>
    public FillSrfContinuity NextContinuity => Step(1);

    /// <summary>
    /// The value a backward toggle gives: edges cycle G0, G2, G1.
    /// </summary>
    public FillSrfContinuity PrevContinuity => Step(-1);

    private FillSrfContinuity Step(int direction)
    {
      if (ObjRef is null || Type != ObjectType.Curve)
        return FillSrfContinuity.Internal;
      if (ObjRef.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
      {
        if (_continuity == FillSrfContinuity.Internal)
          return FillSrfContinuity.G1;
        return (FillSrfContinuity)(((int)_continuity + direction + 3) % 3);
      }
      return _continuity == FillSrfContinuity.Internal ? FillSrfContinuity.G0 : FillSrfContinuity.Internal;
    }

    /// <summary>
    /// Combines the document serial, object id and component index. Two constraints on the same
    /// object and component hash alike however they were built.
    /// </summary>
    public override int GetHashCode()
    {
      return (int)ObjRef.Document.RuntimeSerialNumber ^ ObjRef.ObjectId.GetHashCode() ^ ObjRef.GeometryComponentIndex.GetHashCode();
    }

    /// <summary>
    /// Rebuilds the ObjRef from the document, id and component index so a restored object is
    /// resolved again instead of keeping the reference held at deletion. Falls back to the given
    /// document when the stored one is null.
    /// </summary>
    internal ObjRefContinuity DuplicateRefresh(RhinoDoc doc)
    {
      return Item(new ObjRef(ObjRef.Document ?? doc, ObjRef.ObjectId, ObjRef.GeometryComponentIndex), Type, Continuity);
    }

    public bool Editable() => true;

    public event PropertyChangedEventHandler PropertyChanged;

    protected void RaisePropertyChanged([CallerMemberName] string name = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
  }
}
