/*
 * Wraps a Rhino PointCloud as Grasshopper geometric data that either holds its own copy or refers
 * to a document object by id. The reference id and a cached ObjRef are kept in step: setting the
 * id disposes an ObjRef that names another object, and any edit (Value setter, Transform, Morph)
 * clears the id so the data becomes local. LoadGeometry fetches a duplicate of the referenced
 * cloud after dropping cached display data. Write and Read persist the id and the cloud as bytes.
 * DrawViewportWires builds a DisplayPointSet once and reuses it until ClearCaches disposes it.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.DocObjects;

namespace Grasshopper.Kernel.Types
{
    public class GH_PointCloud : GH_GeometricGoo<PointCloud>, IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef
    {
        public GH_PointCloud()
        {
            this.m_ref_guid = Guid.Empty;
        }

        public GH_PointCloud(PointCloud pointCloud)
          : base(pointCloud)
        {
            this.m_ref_guid = Guid.Empty;
        }

        /// <summary>
        /// Reference-only construction: no geometry is held, so the value stays null until one of
        /// the LoadGeometry overloads succeeds.
        /// </summary>
        public GH_PointCloud(System.Guid ref_guid)
        {
            this.m_ref_guid = Guid.Empty;
            this.m_ref_guid = ref_guid;
        }

        /// <summary>
        /// The cloud is duplicated so later edits to either instance leave the other alone; the id
        /// is copied but the ObjRef is not, so GetObjRef on the copy falls back to an id-only
        /// ObjRef.
        /// </summary>
        public GH_PointCloud(GH_PointCloud other)
        {
            this.m_ref_guid = System.Guid.Empty;
            this.m_value = other.m_value;
            if (this.m_value != null)
                this.m_value = (PointCloud)this.m_value.Duplicate();
            this.m_ref_guid = other.m_ref_guid;
        }

        /// <summary>
        /// A new ObjRef is built from the document and object id instead of keeping the caller's
        /// instance; the value stays null until loaded.
        /// </summary>
        internal GH_PointCloud(ObjRef objectReference)
        {
            this.m_ref_guid = Guid.Empty;
            this.m_ref_guid = objectReference.ObjectId;
            this.m_objref = new ObjRef(objectReference.Document, objectReference.ObjectId);
        }

        /// <summary>
        /// Returns a new ObjRef built from the cached one when present, otherwise one with a null
        /// document from the reference id, and null when neither exists.
        /// </summary>
        ObjRef IGH_GeometricGooWithObjRef.GetObjRef()
        {
            ObjRef objRef;
            if (this.m_objref != null)
                objRef = new ObjRef(this.m_objref);
            else if (this.ReferenceID != Guid.Empty)
                objRef = new ObjRef((RhinoDoc)null, this.ReferenceID);
            else
                objRef = null;
            return objRef;
        }

        /// <summary>
        /// Both duplication paths go through the copy constructor, so the result owns a separate
        /// cloud.
        /// </summary>
        public override IGH_Goo Duplicate() => (IGH_Goo)this.DuplicatePointCloud();

        public override IGH_GeometricGoo DuplicateGeometry() => (IGH_GeometricGoo)this.DuplicatePointCloud();

        public GH_PointCloud DuplicatePointCloud() => new GH_PointCloud(this);

        public override bool IsValid
        {
            get
            {
                bool flag;
                if (this.m_value == null)
                    flag = false;
                else
                    flag = this.m_value.IsValid;
                return flag;
            }
        }

        public override string IsValidWhyNot => GH_Format.FormatPointCloudValidity(this.m_value, "Point Cloud");

        public override BoundingBox Boundingbox
        {
            get
            {
                BoundingBox boundingBox;
                if (this.m_value == null)
                    boundingBox = BoundingBox.Empty;
                else
                    boundingBox = this.m_value.GetBoundingBox(true);
                return boundingBox;
            }
        }

        public override BoundingBox GetBoundingBox(Transform xform)
        {
            BoundingBox boundingBox;
            if (this.m_value == null)
                boundingBox = BoundingBox.Empty;
            else
                boundingBox = this.m_value.GetBoundingBox(xform);
            return boundingBox;
        }

        public override PointCloud Value
        {
            get => this.m_value;
            set
            {
                // Assigning a value detaches from the document: clearing the id also disposes a
                // cached ObjRef whose ObjectId is not empty.
                this.m_value = value;
                this.ReferenceID = Guid.Empty;
            }
        }

        public override string TypeDescription => "Point Cloud";

        public override string TypeName => "Point Cloud";

        public override string ToString() => GH_Format.FormatPointCloud(this);

        public override Guid ReferenceID
        {
            get => this.m_ref_guid;
            set
            {
                this.m_ref_guid = value;
                // The cached ObjRef is kept only while it names the same object as the id, so
                // LoadGeometry never reads through a stale reference.
                if (this.m_objref == null || this.m_objref.ObjectId == this.m_ref_guid)
                    return;
                this.m_objref.Dispose();
                this.m_objref = null;
            }
        }

        public override void ClearCaches()
        {
            base.ClearCaches();
            // m_display is the point set built by DrawViewportWires; disposing it forces a rebuild
            // on the next draw.
            if (this.m_display == null)
                return;
            this.m_display.Dispose();
            this.m_display = null;
        }

        public override bool IsGeometryLoaded => this.m_value != null;

        public override bool LoadGeometry()
        {
            bool flag;
            // A cached ObjRef that carries a document is preferred; otherwise the base
            // implementation loads the geometry.
            if (this.m_objref?.Document != null)
                flag = this.LoadGeometry(this.m_objref);
            else
                flag = base.LoadGeometry();
            return flag;
        }

        public override bool LoadGeometry(Rhino.RhinoDoc doc)
        {
            // Only referenced data is reloaded, through a fresh ObjRef for the given document; the
            // result reports whether a value is present afterwards, so unreferenced data with a
            // value returns true.
            if (this.IsReferencedGeometry)
                this.LoadGeometry(new ObjRef(doc, ReferenceID));
            return this.IsGeometryLoaded;
        }

        private bool LoadGeometry(ObjRef objRef)
        {
            // Caches are cleared before the value is replaced so the old display set is not drawn
            // for new geometry.
            this.ClearCaches();
            // When called from LoadGeometry() the same ObjRef instance comes back and must not be
            // disposed; a different instance replaces and disposes the old one.
            if (!object.ReferenceEquals((object)objRef, (object)this.m_objref))
            {
                this.m_objref?.Dispose();
                this.m_objref = objRef;
            }
            // The document geometry is duplicated so edits here never alter the document object; a
            // missing object or one that is not a point cloud leaves the value null.
            this.m_value = objRef.Object()?.Geometry is PointCloud geometry ? (PointCloud)geometry.Duplicate() : (PointCloud)null;
            return this.m_value != null;
        }

        public override IGH_GeometricGoo Transform(Transform xform)
        {
            IGH_GeometricGoo geometricGoo;
            if (!this.IsValid)
            {
                geometricGoo = null;
            }
            else
            {
                // Transformations that are not similarities, such as non-uniform scaling, call
                // MakeDeformable first; the cloud is changed in place and this same instance is
                // returned.
                if (xform.SimilarityType == TransformSimilarityType.NotSimilarity)
                    this.m_value.MakeDeformable();
                this.m_value.Transform(xform);
                this.ReferenceID = Guid.Empty;
                geometricGoo = (IGH_GeometricGoo)this;
            }
            return geometricGoo;
        }

        public override IGH_GeometricGoo Morph(SpaceMorph xmorph)
        {
            IGH_GeometricGoo geometricGoo;
            if (!this.IsValid)
            {
                geometricGoo = null;
            }
            else
            {
                // Morphs always call MakeDeformable before changing the cloud in place.
                this.m_value.MakeDeformable();
                xmorph.Morph((GeometryBase)this.m_value);
                this.ReferenceID = Guid.Empty;
                geometricGoo = (IGH_GeometricGoo)this;
            }
            return geometricGoo;
        }

        public override bool CastFrom(object source)
        {
            GH_PointCloud target = this;
            // Conversion writes into this instance because target starts as this, using the Both
            // conversion level.
            return GH_Convert.ToGHPointCloud(System.Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(source), GH_Conversion.Both, ref target);
        }

        public override bool CastTo<T>(out T target)
        {
            target = default(T);
            bool flag;
            // Succeeds only when T can hold the type in GH_TypeLib.t_rc_pointcloud, and the caller
            // gets a shallow duplicate rather than the stored instance.
            if (typeof(T).IsAssignableFrom(GH_TypeLib.t_rc_pointcloud))
            {
                if (this.m_value == null)
                {
                    flag = false;
                }
                else
                {
                    object obj = (object)this.m_value.DuplicateShallow();
                    target = (T)obj;
                    flag = true;
                }
            }
            else
                flag = false;
            return flag;
        }

        public override object ScriptVariable()
        {
            object obj;
            if (this.m_value == null)
                obj = (object)null;
            else
                obj = (object)this.m_value.DuplicateShallow();
            return obj;
        }

        public override bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            // The id is always written; the cloud is added only when present and its byte
            // conversion is not null, so reference-only data stores just the id.
            writer.SetGuid("RefID", this.m_ref_guid);
            if (this.m_value != null)
            {
                byte[] val = GH_Convert.CommonObjectToByteArray((CommonObject)this.m_value);
                if (val != null)
                    writer.SetByteArray("ON_Data", val);
            }
            return true;
        }

        public override bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            // Fields are reset first so a stream without ON_Data yields a null value; true is
            // returned even if the bytes fail to convert.
            this.m_ref_guid = Guid.Empty;
            this.m_value = (PointCloud)null;
            this.m_ref_guid = reader.GetGuid("RefID");
            if (reader.ItemExists("ON_Data"))
            {
                byte[] byteArray = reader.GetByteArray("ON_Data");
                this.m_value = GH_Convert.ByteArrayToCommonObject<PointCloud>(byteArray);
            }
            return true;
        }

        public bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            bool flag;
            if (this.m_value == null)
            {
                obj_guid = Guid.Empty;
                flag = false;
            }
            else if (!this.IsValid && !CentralSettings.UserOkayWithBakingInvalidObject("point cloud"))
            {
                obj_guid = Guid.Empty;
                flag = false;
            }
            else
            {
                obj_guid = doc.Objects.Add((GeometryBase)this.m_value, att);
                flag = true;
            }
            return flag;
        }

        public BoundingBox ClippingBox => this.Boundingbox;

        /// <summary>
        /// Point clouds have no mesh preview; all drawing happens in DrawViewportWires.
        /// </summary>
        public void DrawViewportMeshes(GH_PreviewMeshArgs args)
        {
        }

        public void DrawViewportWires(GH_PreviewWireArgs args)
        {
            if (this.m_value != null)
            {
                if (this.m_display == null)
                {
                    // Whether the cloud has colors is read once. Hidden points get an empty fill
                    // and a stroke width of half the UI scale, colored points use their own color,
                    // and any other point keeps its defaults and takes the shared attributes given
                    // at draw time.
                    bool colors = this.m_value.ContainsColors;
                    this.m_display = Rhino.Display.DisplayPointSet.Create(Value.Select(delegate (PointCloudItem x)
                    {
                        var display = new Rhino.Display.DisplayPoint(x.Location);

                        if (x.Hidden)
                            display = display.WithAttributes(new Rhino.Display.DisplayPointAttributes() { FillColor = System.Drawing.Color.Empty, StrokeWidth = GUI.GH_GraphicsUtil.UiScale * 0.5f });
                        else if (colors)
                            display = display.WithAttributes(new Rhino.Display.DisplayPointAttributes() { FillColor = x.Color, StrokeColor = x.Color });

                        return display;
                    }));
                }

                // Rebuilt on every draw from the pipeline settings: the diameter is twice the
                // point cloud radius, so a radius of 2 gives a diameter of 4.
                var attr = new Rhino.Display.DisplayPointAttributes()
                {
                    PointStyle = args.Pipeline.DisplayPipelineAttributes.PointCloudStyle,
                    FillColor = System.Drawing.Color.Black,
                    Diameter = args.Pipeline.DisplayPipelineAttributes.PointCloudRadius * 2,
                    StrokeWidth = 0
                };

                // With a thickness of 1 or less and a colored cloud, the edge attributes stay at
                // their defaults so point colors remain visible; otherwise points are outlined in
                // args.Color with a stroke width equal to the UI scale.
                var edgeAttr = args.Thickness <= 1 && this.m_value.ContainsColors ? new Rhino.Display.DisplayPointAttributes() : new Rhino.Display.DisplayPointAttributes()
                {
                    StrokeColor = args.Color,
                    StrokeWidth = GUI.GH_GraphicsUtil.UiScale * 1.0f
                };

                // Drawing is skipped if DisplayPointSet.Create returned null.
                if (this.m_display != null)
                    args.Pipeline.DrawPoints(this.m_display, attr, edgeAttr);
            }
        }
    }
}
