/*
 * Holds the settings and constraint references for a fill-surface operation as Rhino user data, so
 * they can be attached to an object, copied, saved to and loaded from a 3dm archive, and stored in
 * a history record. Duplicate goes through the copy constructor, Write and Read01 must visit the
 * fields in the same order, and RecordHistory lays out its own numbered slots. Optional values are
 * stored as a presence flag followed by the value.
 */
using System;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.Notifications;
using Mesh = Rhino.Geometry.Mesh;
using BrepLoop = Rhino.Geometry.BrepLoop;
using ControlPoint = Rhino.Geometry.ControlPoint;

namespace Commands.Commands.FillSrf
{
    using System.Runtime.InteropServices;
    using Rhino.DocObjects.Custom;
    using Rhino.FileIO;

    /// <summary>
    /// Rhino uses this Guid to recognise the user data type when reading a file, so changing it
    /// would stop previously saved data from loading as this class.
    /// </summary>
    [Guid("3B513AE9-BE8C-4157-ADE1-5EF5A2D101EF")]
    public class FillSrfModel : UserData
    {
        /// <summary>
        /// Order matters here: Write stores three parallel arrays from this set, and RecordHistory
        /// numbers its slots in the same order.
        /// </summary>
        internal TrulyObservableOrderedSet<ObjRefContinuity> ConstraintObjectRefs { get; set; } = new TrulyObservableOrderedSet<ObjRefContinuity>();
        internal double Tolerance { get; set; } = 0.001;
        internal double AngleTolerance { get; set; } = 1.0;
        internal double CurvatureTolerance { get; set; } = 0.007;
        internal double InternalTolerance { get; set; } = 0.01;
        internal int DegreeU { get; set; } = 5;
        internal int DegreeV { get; set; } = 5;
        internal int SpansU { get; set; } = 1;
        internal int SpansV { get; set; } = 1;
        /// <summary>
        /// Stored as an int, so renumbering the enum would change how saved files load.
        /// </summary>
        internal RhinoVariationalDomain Domain { get; set; } = RhinoVariationalDomain.InitialU;
        internal bool PerformRefinements { get; set; } = true;
        internal int Refinements { get; set; } = 7;
        internal bool TrimEnds { get; set; } = true;

        public FillSrfModel()
        {
        }

        public override string Description => "FillSrf data";

        /// <summary>
        /// Called by Duplicate. Each constraint goes through DuplicateRefresh against the active
        /// document, and InputSurface is rebuilt from its document, id and component index, so the
        /// copy gets its own ObjRef instances.
        /// </summary>
        internal FillSrfModel(FillSrfModel src)
        {
            OnDuplicate(src);
            foreach (var objref in src.ConstraintObjectRefs)
            {
                var c = objref.DuplicateRefresh(RhinoDoc.ActiveDoc);
                ConstraintObjectRefs.Add(c);
            }

            if (src.InputSurface is not null)
            {
                InputSurface = new ObjRef(src.InputSurface.Document, src.InputSurface.ObjectId, src.InputSurface.GeometryComponentIndex);
            }
            
            Tolerance = src.Tolerance;
            AngleTolerance = src.AngleTolerance;
            CurvatureTolerance = src.CurvatureTolerance;
            InternalTolerance = src.InternalTolerance;
            DegreeU = src.DegreeU;
            DegreeV = src.DegreeV;
            SpansU = src.SpansU;
            SpansV = src.SpansV;
            Domain = src.Domain;
            PerformRefinements = src.PerformRefinements;
            Refinements = src.Refinements;
            Stiffness = src.Stiffness;
            UVRotation = src.UVRotation;
            TrimEnds = src.TrimEnds;
            G0int = src.G0int;
            G0 = src.G0;
            G1 = src.G1;
            G2 = src.G2;
        }

        protected override void OnDuplicate(UserData source)
        {
            base.OnDuplicate(source);
        }

        internal FillSrfModel Duplicate() => new FillSrfModel(this);

        internal ObjRef InputSurface{ get; set; }
        internal double Stiffness { get; set; }
        internal double UVRotation { get; set; }

        /// <summary>
        /// Null is kept apart from false, and serialization keeps that difference through the
        /// presence flag.
        /// </summary>
        internal bool? G0int { get; set; }
        internal bool? G0 { get; set; }
        internal bool? G1 { get; set; }
        internal bool? G2 { get; set; }


        /// <summary>
        /// Stiffness is divided by 100 and raised to the fifth power. For example, 50 gives 0.5^5 =
        /// 0.03125 for Bending and 0.96875 for RocBending, while 100 gives 1 and 0. Stretching is
        /// always zero.
        /// </summary>
        internal double Stretching() => 0;
        internal double Bending() => Math.Pow(Stiffness / 100.0, 5);
        internal double RocBending() => 1 - Bending();

        /// <summary>
        /// Returning true makes Rhino save this data with the document every time.
        /// </summary>
        public override bool ShouldWrite => true;

        protected override bool Write(BinaryArchiveWriter archive)
        {
            // Read only accepts version 0.1. Any change to the field order below needs a new
            // version and a matching reader branch.
            archive.Write3dmChunkVersion(0, 1);
            // The three arrays come from the same set in the same order, so index i in each
            // describes the same constraint. Read01 rejects the data if their lengths differ.
            archive.WriteObjRefArray(ConstraintObjectRefs.Select(o => o.ObjRef));
            archive.WriteIntArray(ConstraintObjectRefs.Select(o => (int) o.Type));
            archive.WriteIntArray(ConstraintObjectRefs.Select(o => (int) o.Continuity));

            // A null value is written as a single false. A value is written as true followed by
            // the value.
            void writeNullableBool(bool? b)
            {
                archive.WriteBool(b.HasValue);
                if (b.HasValue)
                {
                    archive.WriteBool(b.Value);
                }
            }


            // The flag tells the reader whether an ObjRef follows.
            archive.WriteBool(InputSurface is not null);
            if (InputSurface is not null)
            {
                archive.WriteObjRef(InputSurface);
            }

            archive.WriteDouble(Tolerance);
            archive.WriteDouble(AngleTolerance);
            archive.WriteDouble(CurvatureTolerance);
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
            archive.WriteBool(TrimEnds);
            writeNullableBool(G0int);
            writeNullableBool(G0);
            writeNullableBool(G1);
            writeNullableBool(G2);

            return true;
        }

        protected override bool Read(BinaryArchiveReader archive)
        {
            archive.Read3dmChunkVersion(out var major, out var minor);

            // Any other version returns false without reading, and the properties keep their
            // current values.
            if (major == 0 && minor == 1) return Read01(archive);
            return false;
        }

        bool Read01(BinaryArchiveReader archive)
        {
            bool? readNullableBool()
            {
                bool? ret = null;
                if (archive.ReadBool())
                {
                    ret = archive.ReadBool();
                }

                return ret;
            }


            var objrefs = archive.ReadObjRefArray();
            var types = archive.ReadIntArray();
            var conts = archive.ReadIntArray();
            // Returning here happens before Clear, so the existing constraints survive data whose
            // array lengths do not match.
            if (objrefs.Length != conts.Length || objrefs.Length != types.Length)
            {
                return false;
            }

            ConstraintObjectRefs.Clear();
            using (var _ = new SuspendCollectionChangedNotifications<ObjRefContinuity>(ConstraintObjectRefs, false))
            {
                for (var i = 0; i < objrefs.Length; i++)
                {
                    var objref = objrefs[i];
                    var type = (ObjectType)types[i];
                    var cont = (FillSrfContinuity)conts[i];
                    // Each stored reference is rebuilt against RhinoDoc.ActiveDoc using only its
                    // object id and component index, then paired with the type and continuity at
                    // the same index.
                    var objRefContinuity = ObjRefContinuity.Item(new ObjRef(RhinoDoc.ActiveDoc, objref.ObjectId, objref.GeometryComponentIndex), type, cont);
                    ConstraintObjectRefs.Add(objRefContinuity);
                }
            }


            // If the flag is false, InputSurface is left unchanged rather than set to null.
            if (archive.ReadBool())
            {
                InputSurface = archive.ReadObjRef(); 
            }
            // These reads must follow the exact order and types used in Write, or every later
            // value is misread.
            Tolerance = archive.ReadDouble();
            AngleTolerance = archive.ReadDouble();
            CurvatureTolerance = archive.ReadDouble();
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
            TrimEnds = archive.ReadBool();
            G0int = readNullableBool();
            G0 = readNullableBool();
            G1 = readNullableBool();
            G2 = readNullableBool();

            return true;
        }

        /// <summary>
        /// Numbered slots start at 1: first the constraint count, then one ObjRef per constraint,
        /// then a flag, then the input surface if present. With two constraints and a surface, slot
        /// 1 holds 2, slots 2 and 3 hold the references, slot 4 holds true and slot 5 holds the
        /// surface. Continuity, type and numeric settings are not recorded here.
        /// </summary>
        public bool RecordHistory(HistoryRecord hr)
        {
            int index = 1;
            hr.SetInt(index++, ConstraintObjectRefs.Count);//1

            foreach (var c in ConstraintObjectRefs)
            {
                hr.SetObjRef(index++, c.ObjRef);
            }

            hr.SetBool(index++, InputSurface is not null); // input srf

            if (InputSurface is not null) hr.SetObjRef(index++, InputSurface);

            return true;
        }
    }
}
