/*
 * Takes one model object and splits its geometry into pieces, each returned as a new model object
 * that copies the input's attributes but has its Id cleared. SolveInstance picks an explode
 * routine by the geometry's goo type: block instance, hatch, mesh, brep, curve, text, dimension,
 * leader or point cloud. For any other type the sequence stays null. The Recursive flag is set
 * from the context menu, saved through Write and restored through Read, and is passed to every
 * routine. The block, curve, leader and dimension routines use it to keep breaking nested pieces
 * down. All routines are lazy iterators, so the work runs only when the output list is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Special;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;

using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Drafting;

namespace IOComponents.ModelAttributes.Components
{
    public class Component_ExplodeModelObject : ZuiComponent
    {
        /// <summary>
        /// Backing field for Recursive. SolveInstance reads it, the context menu flips it, and
        /// Read/Write persist it under the "Recursive" key.
        /// </summary>
        private bool m_recursive;

        /// <summary>
        /// One optional model-object input. SolveInstance looks it up by this parameter's Name, so
        /// the two must stay in step.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Grasshopper.Rhinoceros.Model.Params.Param_ModelObject()
            {
                Name = "Object",
                NickName = "O",
                Description = "Model object to explode",
                Optional = true
            })
        };

        /// <summary>
        /// List access, because one input object can produce many pieces.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Objects",
                NickName = "O",
                Description = "Exploded model objects",
                Access = GH_ParamAccess.list
            })
        };


        public override bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            // When the archive has no "Recursive" entry, the mode is reset to false, so such files
            // load as non-recursive.
            if (!reader.TryGetBoolean("Recursive", ref m_recursive))
                Recursive = false;

            return base.Read(reader);
        }

        public override bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            // Must use the same key that Read looks up, or the mode is lost on reload.
            writer.SetBoolean("Recursive", m_recursive);
            return base.Write(writer);
        }

        /// <summary>
        /// Gets the unique ID for this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{f0574152-cab4-49e4-8b48-f02326970625}");

        /// <summary>
        /// Gets the component's exposure.
        /// This should be either Primary, Secondary or Tertiary.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// Gets the component's icon.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("ExplodeBlockInstance");

        /// <summary>
        /// Initializes a new instance of the Component_ExplodeModelObject class.
        /// </summary>
        public Component_ExplodeModelObject()
          : base
          (
            "Explode Objects",
            "Explode",
            "Explode Objects",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.ObjectsSubcategory
          )
        {

        }

        /// <summary>
        /// Setting this only changes the field. Unlike the menu click, it neither records undo nor
        /// expires the solution.
        /// </summary>
        public bool Recursive { get => m_recursive; set => m_recursive = value; }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);

            GH_DocumentObject.Menu_AppendSeparator(menu);
            // The item's checked state mirrors m_recursive at the moment the menu is built.
            GH_DocumentObject.Menu_AppendItem(menu, "Recursive", RecursiveModeClick, null, enabled: true, m_recursive).ToolTipText = "Explode an object recursively until actual geometry is found.";
        }

        private void RecursiveModeClick(object sender, EventArgs e)
        {
            // The undo event is recorded before the flip, so the state it captures is the mode in
            // effect before the change. The expire then reruns SolveInstance so the Message and
            // the output follow the new mode.
            RecordUndoEvent("Recursive mode Changed");
            m_recursive = !m_recursive;
            ExpireSolution(recompute: true);
        }

        /// <summary>
        /// Loads the instance's geometry and its definition's geometry, then emits one object per
        /// definition member, placed by xform. The top-level call starts xform at the instance's
        /// own transform. In recursive mode, each nested instance multiplies its transform onto the
        /// parent's (xform * instanceRef.Value). For example, an outer translation T holding an
        /// inner instance rotated by R places the inner members with T*R. In non-recursive mode,
        /// nested instances are emitted as whole instance objects.
        /// </summary>
        static IEnumerable<GH_ModelObject> ExplodeBlock(GH_InstanceReference iref, bool recursive, Transform xform)
        {
            // Geometry is loaded before InstanceDefinition and its Objects are read.
            if (!iref.IsGeometryLoaded)
                iref.LoadGeometry();

            if (iref.InstanceDefinition != null && !iref.InstanceDefinition.IsGeometryLoaded)
                iref.InstanceDefinition.LoadGeometry();


            // A null definition yields nothing.
            if (iref.InstanceDefinition != null)
                foreach (var obj in iref.InstanceDefinition.Objects)
                {
                    if (recursive && obj.Geometry is GH_InstanceReference instanceRef)
                    {
                        foreach (var child in ExplodeBlock(instanceRef, recursive, xform * instanceRef.Value))
                            yield return child;
                    }
                    else
                    {
                        // Attributes come from the definition member, not from the reference.
                        // Clearing Id makes the result a new object.
                        var attr = obj.ToAttributes();
                        attr.Id = null;
                        // A duplicate is transformed, so the definition's stored geometry is left
                        // as it is.
                        attr.Geometry = attr.Geometry.DuplicateGeometry().Transform(xform);
                        yield return attr.ToGoo() as GH_ModelObject;
                    }
                }
        }

        static IEnumerable<GH_ModelObject> ExplodeMesh(GH_ModelObject modelObject, bool recursive)
        {
            // DisjointMeshes splits the mesh into its unconnected parts. A fully connected mesh
            // yields a single piece.
            var explodedMeshPieces = (modelObject.Geometry as GH_Mesh).Value.DisjointMeshes();

            foreach (var meshPiece in explodedMeshPieces)
            {
                GH_ModelObject.Attributes objAttributes = modelObject.ToAttributes();
                objAttributes.Id = null;
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(meshPiece);
                yield return objAttributes.ToGoo() as GH_ModelObject;
            }
        }

        static IEnumerable<GH_ModelObject> ExplodeLeader(GH_ModelObject modelObject, bool recursive)
        {
            // Explodes the leader through RhinoCommon. In recursive mode each piece is wrapped as
            // a model object and passed on by its type: text goes to ExplodeText, block instances
            // to ExplodeBlock and curves to ExplodeCurve. A piece of any other type yields nothing
            // in recursive mode, because geometries stays empty.
            var explodedPieces = (modelObject.Geometry as GH_Leader).Value.Explode();

            foreach (var explodedPiece in explodedPieces)
            {
                if (recursive)
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedPiece);

                    // The piece is wrapped first so the sub-routines can read its geometry as goo
                    // and copy its attributes from it.
                    var attrObj = objAttributes.ToGoo() as GH_ModelObject;

                    IEnumerable<GH_ModelObject> geometries = Enumerable.Empty<GH_ModelObject>();

                    switch (explodedPiece)
                    {
                        case TextEntity _:
                            geometries = ExplodeText(attrObj, recursive);
                            break;
                        case InstanceReferenceGeometry _:
                            // The instance's own transform starts the accumulation, as in the
                            // top-level block case.
                            geometries = ExplodeBlock((attrObj.Geometry as GH_InstanceReference), recursive, (attrObj.Geometry as GH_InstanceReference).Value);
                            break;
                        case Curve _:
                            geometries = ExplodeCurve(attrObj, recursive);
                            break;
                    }

                    foreach (var geometry in geometries)
                        yield return geometry as GH_ModelObject;
                }
                else
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedPiece);

                    yield return objAttributes.ToGoo() as GH_ModelObject;
                }
            }
        }

        static IEnumerable<GH_ModelObject> ExplodeDimension(GH_ModelObject modelObject, bool recursive)
        {
            // Same dispatch as ExplodeLeader, applied to the pieces of a dimension.
            var explodedPieces = (modelObject.Geometry as GH_Dimension).Value.Explode();

            foreach (var explodedPiece in explodedPieces)
            {
                if (recursive)
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedPiece);

                    var attrObj = objAttributes.ToGoo() as GH_ModelObject;

                    IEnumerable<GH_ModelObject> geometries = Enumerable.Empty<GH_ModelObject>();

                    switch (explodedPiece)
                    {
                        case TextEntity _:
                            geometries = ExplodeText(attrObj, recursive);
                            break;
                        case InstanceReferenceGeometry _:
                            geometries = ExplodeBlock((attrObj.Geometry as GH_InstanceReference), recursive, (attrObj.Geometry as GH_InstanceReference).Value);
                            break;
                        case Curve _:
                            geometries = ExplodeCurve(attrObj, recursive);
                            break;
                    }

                    foreach (var geometry in geometries)
                        yield return geometry as GH_ModelObject;
                }
                else
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedPiece);

                    yield return objAttributes.ToGoo() as GH_ModelObject;
                }
            }
        }

        static IEnumerable<GH_ModelObject> ExplodeText(GH_ModelObject modelObject, bool recursive)
        {
            // Each exploded text piece becomes one object. The pieces are not broken down further,
            // whatever the mode.
            var explodedTextPieces = (modelObject.Geometry as GH_TextEntity).Value.Explode();

            foreach (var explodedTextPiece in explodedTextPieces)
            {
                var objAttributes = modelObject.ToAttributes();

                objAttributes.Id = null;
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedTextPiece);

                yield return objAttributes.ToGoo() as GH_ModelObject;
            }
        }

        static IEnumerable<GH_ModelObject> ExplodeHatch(GH_ModelObject modelObject, bool recursive)
        {
            // One object per piece returned by the hatch's Explode.
            var explodedHatchPieces = (modelObject.Geometry as GH_Hatch).Value.Explode();

            foreach (var explodedHatchPiece in explodedHatchPieces)
            {
                var objAttributes = modelObject.ToAttributes();

                objAttributes.Id = null;
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(explodedHatchPiece);

                yield return objAttributes.ToGoo() as GH_ModelObject;
            }
        }

        /// <summary>
        /// Emits one object per brep face.
        /// </summary>
        protected static IEnumerable<GH_ModelObject> ExplodeBrep(GH_ModelObject modelObject, bool recursive)
        {
            var brepGeometry = modelObject.Geometry as GH_Brep;
            foreach (var face in brepGeometry.Value.Faces)
            {
                var objAttributes = modelObject.ToAttributes();

                objAttributes.Id = null;
                // DuplicateFace(false) builds a single-face brep without copying the face's render
                // meshes.
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(face.DuplicateFace(false));

                yield return objAttributes.ToGoo() as GH_ModelObject;
            }
        }

        /// <summary>
        /// Tries the curve kinds in a fixed order: polycurve, polyline curve, any curve that
        /// converts to a polyline, line, arc, and finally a NURBS split at kinks. The first kind
        /// that matches produces the output and ends the method. A null curve value yields nothing.
        /// </summary>
        protected static IEnumerable<GH_ModelObject> ExplodeCurve(GH_ModelObject modelObject, bool recursive)
        {
            var b = (modelObject.Geometry as GH_Curve).Value;
            if (b == null)
                yield break;

            if (b is PolyCurve polyCurve)
            {
                // RemoveNesting flattens sub-polycurves so that Explode returns leaf segments
                // instead of nested polycurves.
                if (recursive)
                    polyCurve.RemoveNesting();

                var explodedCurveParts = polyCurve.Explode();

                // Null or empty explode results yield nothing.
                if (explodedCurveParts == null)
                    yield break;

                if (explodedCurveParts.Length == 0)
                    yield break;

                // In recursive mode each segment is fed back into ExplodeCurve. There a polyline
                // segment is split into lines and a smooth NURBS segment into its
                // tangent-continuous spans.
                if (recursive)
                {
                    foreach (var curve in explodedCurveParts)
                    {
                        var objAttributes = modelObject.ToAttributes();

                        objAttributes.Id = null;
                        objAttributes.Geometry = GH_Convert.ToGeometricGoo(curve);
                        foreach (var child in ExplodeCurve(objAttributes.ToGoo() as GH_ModelObject, recursive))
                            yield return child;
                    }
                }
                else
                {
                    foreach (var curve in explodedCurveParts)
                    {
                        var objAttributes = modelObject.ToAttributes();

                        objAttributes.Id = null;
                        objAttributes.Geometry = GH_Convert.ToGeometricGoo(curve);
                        yield return objAttributes.ToGoo() as GH_ModelObject;
                    }
                }

                yield break;
            }

            if (b is PolylineCurve polyline)
            {
                for (int i = 0; i < polyline.PointCount - 1; i++)
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(new LineCurve(polyline.Point(i), polyline.Point(i + 1)));
                    yield return objAttributes.ToGoo() as GH_ModelObject;
                }
                yield break;
            }

            // Catches curves of other types whose shape is a polyline and splits them into line
            // segments the same way.
            if (b.TryGetPolyline(out Polyline tryPolyline))
            {
                for (int i = 0; i < tryPolyline.Count - 1; i++)
                {
                    var objAttributes = modelObject.ToAttributes();
                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(new LineCurve(tryPolyline[i], tryPolyline[i + 1]));
                    yield return objAttributes.ToGoo() as GH_ModelObject;
                }

                yield break;
            }

            // Lines and arcs cannot be split further, so each is returned as one duplicate.
            if (b is LineCurve line)
            {
                var objAttributes = modelObject.ToAttributes();
                objAttributes.Id = null;
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(line.DuplicateCurve());
                yield return objAttributes.ToGoo() as GH_ModelObject;

                yield break;
            }

            if (b is ArcCurve arc)
            {
                var objAttributes = modelObject.ToAttributes();
                objAttributes.Id = null;
                objAttributes.Geometry = GH_Convert.ToGeometricGoo(arc.DuplicateCurve());
                yield return objAttributes.ToGoo() as GH_ModelObject;

                yield break;
            }

            // Fallback for any remaining curve: its NURBS form is cut at every C1 (tangent)
            // discontinuity. For example, on a domain of [0,3] with kinks at 1 and 2, the spans
            // are [0,1], [1,2] and [2,3]. A curve without kinks comes back whole. A failed NURBS
            // conversion yields nothing.
            var nurbs = b.ToNurbsCurve();
            if (nurbs == null)
                yield break;

            double t0 = nurbs.Domain.Min;
            double t1 = nurbs.Domain.Max;
            while (true)
            {
                double pt;
                // When no further discontinuity exists, the remaining span [t0,t1] is the last
                // piece.
                if (!nurbs.GetNextDiscontinuity(Continuity.C1_locus_continuous, t0, t1, out pt))
                {
                    var add = new Interval(t0, t1);
                    // A last span of zero length ends the method without emitting anything.
                    if (!(add.Length > 1e-16))
                        yield break;

                    var curve = nurbs.Trim(add);
                    // An invalid trim of the last span ends the method. Earlier invalid spans are
                    // skipped instead.
                    if (!curve.IsValid)
                        yield break;

                    var objAttributes = modelObject.ToAttributes();
                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(curve);
                    yield return objAttributes.ToGoo() as GH_ModelObject;

                    yield break;
                }

                var add2 = new Interval(t0, pt);
                // t0 moves to the break before the trim, so the next search starts from this
                // discontinuity and the loop keeps advancing toward t1.
                t0 = pt;
                // Spans shorter than 1e-16 are not emitted, but t0 still advances past them.
                if (!(add2.Length < 1e-16))
                {
                    var curve2 = nurbs.Trim(add2);
                    if (curve2.IsValid)
                    {
                        var objAttributes = modelObject.ToAttributes();
                        objAttributes.Id = null;
                        objAttributes.Geometry = GH_Convert.ToGeometricGoo(curve2);
                        yield return objAttributes.ToGoo() as GH_ModelObject;
                    }
                }
            }
        }

        protected static IEnumerable<GH_ModelObject> ExplodePointCloud(GH_ModelObject modelObject, bool recursive)
        {
            var pointCloud = modelObject.Geometry as GH_PointCloud;
            // A null cloud yields nothing. Otherwise each point's location becomes a separate
            // point object.
            if (pointCloud.Value != null)
                foreach (var point in pointCloud.Value)
                {
                    var objAttributes = modelObject.ToAttributes();

                    objAttributes.Id = null;
                    objAttributes.Geometry = GH_Convert.ToGeometricGoo(new Point3d(point.Location));

                    yield return objAttributes.ToGoo() as GH_ModelObject;
                }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Shows the current mode on the canvas under the component.
            if (Recursive)
                Message = "Recursive";
            else Message = string.Empty;

            int index = 0;
            // If reading the input fails, the method returns and sets no output.
            if (!TryGetData<GH_ModelObject>(DA, inputs[index++].Param.Name, out var modelObject))
                return;

            // A null or invalid object produces no output.
            if (modelObject == null || !modelObject.IsValid)
                return;

            IEnumerable<GH_ModelObject> objects = null;

            switch (modelObject.Geometry)
            {
                case GH_InstanceReference iref:
                    // A definition with a null Objects list produces no output.
                    if (iref.InstanceDefinition.Objects == null)
                        return;
                    // The instance's transform places the definition's members where the instance
                    // sits in the model.
                    objects = ExplodeBlock(iref, Recursive, iref.Value);
                    break;

                case GH_Hatch hatch:
                    objects = ExplodeHatch(modelObject, Recursive);
                    break;

                case GH_Mesh mesh:
                    objects = ExplodeMesh(modelObject, Recursive);
                    break;

                case GH_Brep brep:
                    objects = ExplodeBrep(modelObject, Recursive);
                    break;

                case GH_Curve curve:
                    objects = ExplodeCurve(modelObject, Recursive);
                    break;

                case GH_TextEntity text:
                    objects = ExplodeText(modelObject, Recursive);
                    break;

                case GH_Dimension dim:
                    objects = ExplodeDimension(modelObject, Recursive);
                    break;

                case GH_Leader leader:
                    objects = ExplodeLeader(modelObject, Recursive);
                    break;

                case GH_PointCloud ptCloud:
                    objects = ExplodePointCloud(modelObject, Recursive);
                    break;
            }

            index = 0;
            // The lazy explode sequence is evaluated here, when the output list is filled. It is
            // null when no case matched.
            TrySetDataList(DA, outputs[index++].Param.Name, () => objects);
        }
    }
}
