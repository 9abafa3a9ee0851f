/*
 * Stores the settings and constraint references for a patch surface as Rhino user data, so they
 * travel with the object they are attached to and are saved in its 3dm file. ConstraintObjectRefs
 * and InputSurface are the shared state that duplication, archive reading and writing, and history
 * recording all walk. Write emits chunk version 0.5, while Read sends older chunks to their own
 * readers. Each reader fills the same fields and rebinds the constraint references to the active
 * document. A subset of the numeric settings also round-trips through PersistentSettings, and a
 * transform discards the constraint references.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Runtime.Notifications;
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Commands.Commands.Patch
{
  [Guid("3B513AE9-BE8C-4157-ADE1-5EF5A2D101EF")]
  public partial class PatchModel : UserData
  {
    /// <summary>
    /// Static, so it is shared by every instance and counts ReadFromSettings calls across all of
    /// them. As a result, only the first call in the process skips the tolerance keys.
    /// </summary>
    static int _readFromSettingsCounter;

    public override string Description => "Patch data";

    internal PatchModel Duplicate() => new PatchModel(this);

    /// <summary>
    /// These defaults serve a new model and are also the fallbacks in ReadFromSettings.
    /// PreserveInputEdges, UVRotation and the G flags keep their type defaults of false, 0 and
    /// null.
    /// </summary>
    public PatchModel()
    {
      ConstraintObjectRefs = new TrulyObservableOrderedSet<ObjRefContinuity>();
      Tolerance = 0.001;
      AngleTolerance = 1.0;
      CurvatureTolerance = 0.007;
      FlatRadius = 1000.0;
      InternalTolerance = 0.01;
      DegreeU = 5;
      DegreeV = 5;
      SpansU = 1;
      SpansV = 1;
      Domain = RhinoVariationalDomain.Molded;
      PerformRefinements = true;
      Refinements = 7;
      Stiffness = 50.0;
    }

    /// <summary>A copy of the source with its own, refreshed references (see OnDuplicate).</summary>
    internal PatchModel(PatchModel source) : this()
    {
      // this() has already set the defaults, and OnDuplicate then overwrites them with the
      // source's values.
      OnDuplicate(source);
    }

    protected override void OnTransform(Transform transform)
    {
      base.OnTransform(transform);
      // A transformed object keeps its patch settings but loses every constraint reference.
      ConstraintObjectRefs.Clear();
    }

    protected override void OnDuplicate(UserData source)
    {
      base.OnDuplicate(source);
      // User data of any other type leaves this model unchanged.
      var other = source as PatchModel;
      if (other is null)
        return;

      // Each reference is rebuilt with DuplicateRefresh, using the active document when an item
      // has none. The copies are appended to whatever the set already holds.
      foreach (var item in other.ConstraintObjectRefs)
        ConstraintObjectRefs.Add(item.DuplicateRefresh(RhinoDoc.ActiveDoc));

      // Copied only when the reference is bound to a document; otherwise InputSurface keeps its
      // current value, which is null for a fresh model.
      if (other.InputSurface?.Document != null)
        InputSurface = new ObjRef(other.InputSurface.Document, other.InputSurface.ObjectId, other.InputSurface.GeometryComponentIndex);

      Tolerance = other.Tolerance;
      AngleTolerance = other.AngleTolerance;
      CurvatureTolerance = other.CurvatureTolerance;
      FlatRadius = other.FlatRadius;
      InternalTolerance = other.InternalTolerance;
      DegreeU = other.DegreeU;
      DegreeV = other.DegreeV;
      SpansU = other.SpansU;
      SpansV = other.SpansV;
      Domain = other.Domain;
      PerformRefinements = other.PerformRefinements;
      Refinements = other.Refinements;
      PreserveInputEdges = other.PreserveInputEdges;
      Stiffness = other.Stiffness;
      UVRotation = other.UVRotation;
      G0int = other.G0int;
      G0 = other.G0;
      G1 = other.G1;
      G2 = other.G2;
    }

    internal bool ReadFromSettings(RhinoDoc doc, PersistentSettings settings)
    {
      // A fresh model supplies the fallback value for every missing key.
      var defaults = new PatchModel();
      Stiffness = settings.GetDouble("Stiffness", defaults.Stiffness);
      DegreeU = settings.GetInteger("DegreeU", defaults.DegreeU);
      DegreeV = settings.GetInteger("DegreeV", defaults.DegreeV);
      Domain = settings.GetEnumValue<RhinoVariationalDomain>("Domain", defaults.Domain);
      UVRotation = settings.GetDouble("UVRotation", defaults.UVRotation);
      SpansU = settings.GetInteger("SpansU", defaults.SpansU);
      SpansV = settings.GetInteger("SpansV", defaults.SpansV);
      // The tolerance keys are skipped on the first call in the process and read on every later
      // call. For example, the first model keeps Tolerance 0.001 even when 0.01 was saved.
      if (_readFromSettingsCounter > 0)
      {
        Tolerance = settings.GetDouble("Tolerance", defaults.Tolerance);
        AngleTolerance = settings.GetDouble("AngleTolerance", defaults.AngleTolerance);
        InternalTolerance = settings.GetDouble("InternalTolerance", defaults.InternalTolerance);
        CurvatureTolerance = settings.GetDouble("CurvatureTolerance", defaults.CurvatureTolerance);
        FlatRadius = settings.GetDouble("FlatRadius", defaults.FlatRadius);
      }
      _readFromSettingsCounter++;
      return true;
    }

    internal bool WriteToSettings(RhinoDoc doc, PersistentSettings settings)
    {
      // Writes every key ReadFromSettings reads, including the tolerances it may skip.
      // Refinements, PerformRefinements, PreserveInputEdges and the G flags are not stored here.
      settings.SetDouble("Stiffness", Stiffness);
      settings.SetInteger("DegreeU", DegreeU);
      settings.SetInteger("DegreeV", DegreeV);
      settings.SetEnumValue<RhinoVariationalDomain>("Domain", Domain);
      settings.SetDouble("UVRotation", UVRotation);
      settings.SetInteger("SpansU", SpansU);
      settings.SetInteger("SpansV", SpansV);
      settings.SetDouble("Tolerance", Tolerance);
      settings.SetDouble("AngleTolerance", AngleTolerance);
      settings.SetDouble("InternalTolerance", InternalTolerance);
      settings.SetDouble("CurvatureTolerance", CurvatureTolerance);
      settings.SetDouble("FlatRadius", FlatRadius);
      return true;
    }

    /// <summary>
    /// The insertion order of this set is the order of the archive arrays and of the history slots.
    /// </summary>
    internal TrulyObservableOrderedSet<ObjRefContinuity> ConstraintObjectRefs { get; set; }
    internal ObjRef InputSurface { get; set; }
    internal bool PreserveInputEdges { get; set; }
    internal double Tolerance { get; set; }
    internal double AngleTolerance { get; set; }
    internal double CurvatureTolerance { get; set; }
    internal double FlatRadius { get; set; }
    internal double InternalTolerance { get; set; }
    internal int DegreeU { get; set; }
    internal int DegreeV { get; set; }
    internal int SpansU { get; set; }
    internal int SpansV { get; set; }
    internal RhinoVariationalDomain Domain { get; set; }
    internal bool PerformRefinements { get; set; }
    internal int Refinements { get; set; }
    internal double Stiffness { get; set; }
    internal double UVRotation { get; set; }
    internal bool? G0int { get; set; }
    internal bool? G0 { get; set; }
    internal bool? G1 { get; set; }
    internal bool? G2 { get; set; }

    internal double Stretching() => 0.0;
    /// <summary>
    /// Stiffness is divided by 100 and raised to the fifth power: 50 gives 0.5^5 = 0.03125, so
    /// RocBending is 0.96875, and 100 gives 1 and 0.
    /// </summary>
    internal double Bending() => Math.Pow(Stiffness / 100.0, 5.0);
    internal double RocBending() => 1.0 - Bending();

    public override bool ShouldWrite => true;

    protected override bool Write(BinaryArchiveWriter archive)
    {
      // Version 0.5 selects Read05, which expects exactly the field order written below.
      archive.Write3dmChunkVersion(0, 5);
      // Three parallel arrays in set order, one entry per constraint; every reader rejects them
      // when their lengths differ.
      archive.WriteObjRefArray(ConstraintObjectRefs.Select(o => o.ObjRef));
      archive.WriteIntArray(ConstraintObjectRefs.Select(o => (int)o.Type));
      archive.WriteIntArray(ConstraintObjectRefs.Select(o => (int)o.Continuity));

      // A nullable bool is written as a presence flag, followed by its value only when present.
      void WriteNullableBool(bool? value)
      {
        archive.WriteBool(value.HasValue);
        if (value.HasValue)
          archive.WriteBool(value.Value);
      }

      // The surface and PreserveInputEdges are written only when a surface is set, behind a
      // leading flag.
      archive.WriteBool(InputSurface != null);
      if (InputSurface != null)
      {
        archive.WriteObjRef(InputSurface);
        archive.WriteBool(PreserveInputEdges);
      }
      archive.WriteDouble(Tolerance);
      archive.WriteDouble(AngleTolerance);
      archive.WriteDouble(CurvatureTolerance);
      archive.WriteDouble(FlatRadius);
      archive.WriteDouble(InternalTolerance);
      archive.WriteInt(DegreeU);
      archive.WriteInt(DegreeV);
      archive.WriteInt(SpansU);
      archive.WriteInt(SpansV);
      archive.WriteInt((int)Domain);
      archive.WriteBool(PerformRefinements);
      archive.WriteInt(Refinements);
      archive.WriteDouble(Stiffness);
      archive.WriteDouble(UVRotation);
      WriteNullableBool(G0int);
      WriteNullableBool(G0);
      WriteNullableBool(G1);
      WriteNullableBool(G2);
      return true;
    }

    protected override bool Read(BinaryArchiveReader archive)
    {
      archive.Read3dmChunkVersion(out int major, out int minor);
      if (major == 0 && minor == 1)
        return Read01(archive);
      if (major == 0 && minor == 2)
        return Read02(archive);
      if (major == 0 && minor == 3)
        return Read03(archive);
      if (major == 0 && minor == 4)
        return Read04(archive);
      // Any other version, including any major other than 0, reports a failed read.
      return major == 0 && minor == 5 && Read05(archive);
    }

    /// <summary>
    /// Reads the fields in exactly the order Write emits them.
    /// </summary>
    private bool Read05(BinaryArchiveReader archive)
    {
      bool? ReadNullableBool() => archive.ReadBool() ? archive.ReadBool() : (bool?)null;

      var refs = archive.ReadObjRefArray();
      var types = archive.ReadIntArray();
      var continuities = archive.ReadIntArray();
      if (refs.Length != continuities.Length || refs.Length != types.Length)
        return false;

      // Clear runs before the SuspendCollectionChangedNotifications scope, and the adds run inside
      // it.
      ConstraintObjectRefs.Clear();
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
      {
        for (int i = 0; i < refs.Length; i++)
        {
          var oRef = refs[i];
          // The stored document is not used: each reference is rebound to the active document by
          // object id and component index. Each continuity passes the setter check, so an
          // unsupported value leaves the enum default.
          ConstraintObjectRefs.Add(ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, oRef.ObjectId, oRef.GeometryComponentIndex), (ObjectType)types[i], (PatchContinuity)continuities[i]));
        }
      }

      if (archive.ReadBool())
      {
        // Unlike the constraints, the surface reference is kept as read. When the flag is false,
        // InputSurface and PreserveInputEdges keep their current values.
        InputSurface = archive.ReadObjRef();
        PreserveInputEdges = archive.ReadBool();
      }
      Tolerance = archive.ReadDouble();
      AngleTolerance = archive.ReadDouble();
      CurvatureTolerance = archive.ReadDouble();
      FlatRadius = archive.ReadDouble();
      InternalTolerance = archive.ReadDouble();
      DegreeU = archive.ReadInt();
      DegreeV = archive.ReadInt();
      SpansU = archive.ReadInt();
      SpansV = archive.ReadInt();
      Domain = (RhinoVariationalDomain)archive.ReadInt();
      PerformRefinements = archive.ReadBool();
      Refinements = archive.ReadInt();
      Stiffness = archive.ReadDouble();
      UVRotation = archive.ReadDouble();
      G0int = ReadNullableBool();
      G0 = ReadNullableBool();
      G1 = ReadNullableBool();
      G2 = ReadNullableBool();
      return true;
    }

    private bool Read04(BinaryArchiveReader archive)
    {
      bool? ReadNullableBool() => archive.ReadBool() ? archive.ReadBool() : (bool?)null;

      var refs = archive.ReadObjRefArray();
      var types = archive.ReadIntArray();
      var continuities = archive.ReadIntArray();
      if (refs.Length != continuities.Length || refs.Length != types.Length)
        return false;

      ConstraintObjectRefs.Clear();
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
      {
        for (int i = 0; i < refs.Length; i++)
        {
          var oRef = refs[i];
          ConstraintObjectRefs.Add(ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, oRef.ObjectId, oRef.GeometryComponentIndex), (ObjectType)types[i], (PatchContinuity)continuities[i]));
        }
      }

      if (archive.ReadBool())
      {
        InputSurface = archive.ReadObjRef();
        PreserveInputEdges = archive.ReadBool();
      }
      Tolerance = archive.ReadDouble();
      AngleTolerance = archive.ReadDouble();
      CurvatureTolerance = archive.ReadDouble();
      var flatCurvature = archive.ReadDouble();
      // This chunk holds a flat curvature rather than a radius, so it is inverted: 0.001 becomes
      // 1000, and 0 gives positive infinity.
      FlatRadius = 1.0 / flatCurvature;
      InternalTolerance = archive.ReadDouble();
      DegreeU = archive.ReadInt();
      DegreeV = archive.ReadInt();
      SpansU = archive.ReadInt();
      SpansV = archive.ReadInt();
      Domain = (RhinoVariationalDomain)archive.ReadInt();
      PerformRefinements = archive.ReadBool();
      Refinements = archive.ReadInt();
      Stiffness = archive.ReadDouble();
      UVRotation = archive.ReadDouble();
      G0int = ReadNullableBool();
      G0 = ReadNullableBool();
      G1 = ReadNullableBool();
      G2 = ReadNullableBool();
      return true;
    }

    private bool Read03(BinaryArchiveReader archive)
    {
      bool? ReadNullableBool() => archive.ReadBool() ? archive.ReadBool() : (bool?)null;

      var refs = archive.ReadObjRefArray();
      var types = archive.ReadIntArray();
      var continuities = archive.ReadIntArray();
      if (refs.Length != continuities.Length || refs.Length != types.Length)
        return false;

      ConstraintObjectRefs.Clear();
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
      {
        for (int i = 0; i < refs.Length; i++)
        {
          var oRef = refs[i];
          ConstraintObjectRefs.Add(ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, oRef.ObjectId, oRef.GeometryComponentIndex), (ObjectType)types[i], (PatchContinuity)continuities[i]));
        }
      }

      if (archive.ReadBool())
      {
        InputSurface = archive.ReadObjRef();
        PreserveInputEdges = archive.ReadBool();
      }
      Tolerance = archive.ReadDouble();
      AngleTolerance = archive.ReadDouble();
      CurvatureTolerance = archive.ReadDouble();
      // Chunk 0.3 holds no flat value, so the radius is derived from the tolerance just read:
      // 0.001 gives 1000, the constructor default.
      FlatRadius = 1.0 / Tolerance;
      InternalTolerance = archive.ReadDouble();
      DegreeU = archive.ReadInt();
      DegreeV = archive.ReadInt();
      SpansU = archive.ReadInt();
      SpansV = archive.ReadInt();
      Domain = (RhinoVariationalDomain)archive.ReadInt();
      PerformRefinements = archive.ReadBool();
      Refinements = archive.ReadInt();
      Stiffness = archive.ReadDouble();
      UVRotation = archive.ReadDouble();
      G0int = ReadNullableBool();
      G0 = ReadNullableBool();
      G1 = ReadNullableBool();
      G2 = ReadNullableBool();
      return true;
    }

    private bool Read02(BinaryArchiveReader archive)
    {
      bool? ReadNullableBool() => archive.ReadBool() ? archive.ReadBool() : (bool?)null;

      var refs = archive.ReadObjRefArray();
      var types = archive.ReadIntArray();
      var continuities = archive.ReadIntArray();
      if (refs.Length != continuities.Length || refs.Length != types.Length)
        return false;

      ConstraintObjectRefs.Clear();
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
      {
        for (int i = 0; i < refs.Length; i++)
        {
          var oRef = refs[i];
          ConstraintObjectRefs.Add(ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, oRef.ObjectId, oRef.GeometryComponentIndex), (ObjectType)types[i], (PatchContinuity)continuities[i]));
        }
      }

      // Chunk 0.2 has no PreserveInputEdges after the surface, so that property keeps its current
      // value.
      if (archive.ReadBool())
        InputSurface = archive.ReadObjRef();
      Tolerance = archive.ReadDouble();
      AngleTolerance = archive.ReadDouble();
      CurvatureTolerance = archive.ReadDouble();
      FlatRadius = 1.0 / Tolerance;
      InternalTolerance = archive.ReadDouble();
      DegreeU = archive.ReadInt();
      DegreeV = archive.ReadInt();
      SpansU = archive.ReadInt();
      SpansV = archive.ReadInt();
      Domain = (RhinoVariationalDomain)archive.ReadInt();
      PerformRefinements = archive.ReadBool();
      Refinements = archive.ReadInt();
      Stiffness = archive.ReadDouble();
      UVRotation = archive.ReadDouble();
      G0int = ReadNullableBool();
      G0 = ReadNullableBool();
      G1 = ReadNullableBool();
      G2 = ReadNullableBool();
      return true;
    }

    private bool Read01(BinaryArchiveReader archive)
    {
      bool? ReadNullableBool() => archive.ReadBool() ? archive.ReadBool() : (bool?)null;

      var refs = archive.ReadObjRefArray();
      var types = archive.ReadIntArray();
      var continuities = archive.ReadIntArray();
      if (refs.Length != continuities.Length || refs.Length != types.Length)
        return false;

      ConstraintObjectRefs.Clear();
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
      {
        for (int i = 0; i < refs.Length; i++)
        {
          var oRef = refs[i];
          ConstraintObjectRefs.Add(ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, oRef.ObjectId, oRef.GeometryComponentIndex), (ObjectType)types[i], (PatchContinuity)continuities[i]));
        }
      }

      if (archive.ReadBool())
        InputSurface = archive.ReadObjRef();
      Tolerance = archive.ReadDouble();
      AngleTolerance = archive.ReadDouble();
      CurvatureTolerance = archive.ReadDouble();
      FlatRadius = 1.0 / Tolerance;
      InternalTolerance = archive.ReadDouble();
      DegreeU = archive.ReadInt();
      DegreeV = archive.ReadInt();
      SpansU = archive.ReadInt();
      SpansV = archive.ReadInt();
      Domain = (RhinoVariationalDomain)archive.ReadInt();
      PerformRefinements = archive.ReadBool();
      Refinements = archive.ReadInt();
      Stiffness = archive.ReadDouble();
      UVRotation = archive.ReadDouble();
      // Chunk 0.1 has one extra bool here, which is read and discarded to keep the following
      // fields aligned.
      archive.ReadBool();
      G0int = ReadNullableBool();
      G0 = ReadNullableBool();
      G1 = ReadNullableBool();
      G2 = ReadNullableBool();
      return true;
    }

    public bool RecordHistory(HistoryRecord hr)
    {
      // History slots start at 1 and hold the count, one reference per constraint, a surface flag
      // and then the surface itself. With two constraints and a surface, slots 1 to 5 hold 2, ref,
      // ref, true and the surface. Types and continuities are not recorded.
      int index = 1;
      hr.SetInt(index++, ConstraintObjectRefs.Count);
      foreach (var item in ConstraintObjectRefs)
        hr.SetObjRef(index++, item.ObjRef);

      hr.SetBool(index++, InputSurface != null);
      if (InputSurface != null)
        hr.SetObjRef(index++, InputSurface);
      return true;
    }
  }
}
