/*
 * Inflates selected closed planar curves into smooth puffed meshes and adds the accepted result to
 * the document. RunCommand collects the curves and passes them to GetOptions. GetOptions restores
 * saved settings, shows a live preview through a display conduit, and runs a height prompt; every
 * option change or typed height rebuilds the preview through CreatePuffedMesh. CreatePuffedMesh
 * fills each planar region with a flat mesh and lifts its interior vertices along the plane
 * normal, using their distances to the boundary. The accepted mesh goes back to RunCommand through
 * the resultMesh field, and RunCommand adds it to the document and then saves the settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;

using Rhino.Input.Custom;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Input;
using System.Threading.Tasks;
using System.Drawing;
using System.Windows.Forms;

namespace Commands.Commands.TestCommands
{
    /// <summary>
    /// Option values and the accepted mesh are instance fields shared by RunCommand and GetOptions,
    /// so they stay on this object between calls.
    /// </summary>
    public class PuffCurve : Command
    {
        public PuffCurve()
        {
            // Instance always refers to the most recently constructed command object.
            Instance = this;
        }

        ///<summary>The only instance of the PuffCurve command.</summary>
        public static PuffCurve Instance { get; private set; }

        /// <summary>
        /// These initial values are overwritten on every run, because RunCommand passes these
        /// fields as out arguments to GetOptions, which first loads them from stored settings.
        /// </summary>
        private double height = 10, resolution = 3;
        private double flattenDistance, draftAngle;
        bool flip;
        bool quadRemesh;
        bool outputSubD;

        /// <summary>
        /// Set only when the user accepts the preview with Enter; RunCommand consumes it and then
        /// resets it to null.
        /// </summary>
        private Mesh resultMesh;

        ///<returns>The command name as it appears on the Rhino command line.</returns>
        public override string EnglishName
        {
            get { return LOC.COMMANDNAME("InflateCrv"); }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            quadRemesh = false;

            GetObject go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString(
              "Select closed planar curves to inflate", 3800));
            go.GroupSelect = true;
            // Only curves that are both closed and planar can be picked, so invalid curves are
            // rejected during selection instead of failing later in CreatePlanarBreps.
            go.SetCustomGeometryFilter((rhObject, geometry, ci) =>
            {
                if (geometry is Curve c)
                {
                    return c.IsClosed && c.IsPlanar();
                }
                return false;
            });
            // A minimum of 1 and a maximum of 0 require at least one curve and allow any number of
            // them.
            go.GetMultiple(1, 0);

            if (go.CommandResult() != Result.Success)
                return go.CommandResult();


            // Get the curves
            List<Curve> toolCurves = new List<Curve>();
            foreach (ObjRef curveRef in go.Objects())
            {
                Curve curveToApply = curveRef.Curve();
                // A reference that yields no curve is skipped, so the list may be shorter than the
                // selection.
                if (curveToApply != null)
                {
                    toolCurves.Add(curveToApply);
                }
            }

            if (toolCurves.Count == 0)
            {
                return Result.Failure;
            }

            // The out arguments write straight into the fields, so the fields hold the stored
            // settings even when the prompt is cancelled, and the final option values when it
            // succeeds.
            var res = GetOptions(toolCurves, doc, out height, out flattenDistance, out draftAngle, out resolution, out flip, out quadRemesh, out outputSubD);


            // Store last-used settings.

            if (res == Result.Success)
            {
                if (resultMesh != null)
                {
                    // The Output toggle can still be true after QuadRemesh was switched off during
                    // the prompt, so both flags are tested before converting to SubD.
                    if (outputSubD && quadRemesh)
                    {
                        var options = SubDCreationOptions.ConvexAndConcaveCornersAndInteriorCreases;
                        var subD = SubD.CreateFromMesh(resultMesh, options);
                        doc.Objects.Add(subD);
                    }
                    else
                        doc.Objects.Add(resultMesh);
                }

                resultMesh = null;
                doc.Views.Redraw();

                // Settings are saved only after a successful run, under the same keys that
                // GetOptions reads at its start.
                Settings.SetDouble(Localization.LocalizeString("Height", 3801), height);
                Settings.SetDouble(Localization.LocalizeString("Flattening", 3802), flattenDistance);
                Settings.SetDouble(Localization.LocalizeString("DraftAngle", 3803), draftAngle);
                Settings.SetDouble(Localization.LocalizeString("Resolution", 3804), resolution);
                Settings.SetBool(Localization.LocalizeString("Flip", 3805), flip);
                Settings.SetBool(Localization.LocalizeString("QuadRemesh", 3806), quadRemesh);
                Settings.SetBool(Localization.LocalizeString("Output", 3807), outputSubD);
            }

            return res;
        }

        Result GetOptions(List<Curve> curves, RhinoDoc doc, out double height, out double flattenDistance, out double draftAngle, out double resolution, out bool flip, out bool quadRemesh, out bool outputSubD)
        {
            // The fallback values 10, 0, 0 and 3 match the field defaults and are used when no
            // setting has been stored yet.
            height = Settings.GetDouble(Localization.LocalizeString("Height", 3808), 10);
            flattenDistance = Settings.GetDouble(Localization.LocalizeString("Flattening", 3809), 0);
            draftAngle = Settings.GetDouble(Localization.LocalizeString("DraftAngle", 3810), 0);
            resolution = Settings.GetDouble(Localization.LocalizeString("Resolution", 3811), 3);
            flip = Settings.GetBool(Localization.LocalizeString("Flip", 3812), false);
            quadRemesh = Settings.GetBool(Localization.LocalizeString("QuadRemesh", 3813), false);

            // The stored Output value is read only when quad remeshing was on; otherwise SubD
            // output is forced off.
            if (quadRemesh)
                outputSubD = Settings.GetBool(Localization.LocalizeString("Output", 3814), false);
            else
                outputSubD = false;


            GetNumber gn = new GetNumber();
            gn.SetCommandPrompt(Localization.LocalizeString(
              "Height", 3815));
            gn.AcceptNothing(true);

            // The option bounds limit flattening to 0 to 1, draft angle to 0 to 89 degrees and
            // resolution to 1 to 20. The 89-degree cap keeps tan(90 - draft) in CreatePuffedMesh
            // finite and positive.
            OptionDouble flattenOption = new OptionDouble(flattenDistance, 0, 1);
            gn.AddOptionDouble(Localization.LocalizeString("Flattening", 3816), ref flattenOption);

            OptionDouble draftOption = new OptionDouble(draftAngle, 0, 89);
            gn.AddOptionDouble(Localization.LocalizeString("DraftAngle", 3817), ref draftOption);

            OptionDouble resolutionOption = new OptionDouble(resolution, 1, 20);
            gn.AddOptionDouble(Localization.LocalizeString("Resolution", 3818), ref resolutionOption);

            OptionToggle flipOption = new OptionToggle(flip, Localization.LocalizeString("No", 3819), Localization.LocalizeString("Yes", 3820));
            gn.AddOptionToggle(Localization.LocalizeString("Flip", 3821), ref flipOption);

            OptionToggle quadRemeshOption = new OptionToggle(quadRemesh, Localization.LocalizeString("No", 3822), Localization.LocalizeString("Yes", 3823));
            gn.AddOptionToggle(Localization.LocalizeString("QuadRemesh", 3824), ref quadRemeshOption);

            // The toggle starts false whatever the stored Output value is, so Mesh is the initial
            // choice on every run.
            OptionToggle outputSubDOption = new OptionToggle(false, Localization.LocalizeString("Mesh", 3825), Localization.LocalizeString("SubD", 3826));

            if (quadRemeshOption.CurrentValue) // Want Mesh to be default for next run
                gn.AddOptionToggle(Localization.LocalizeString("Output", 3827), ref outputSubDOption);

            // Disposing the conduit disables it, so the preview disappears on every exit from this
            // block, including the early return.
            using (PuffCurveDisplayConduit conduit = new PuffCurveDisplayConduit())
            {
                conduit.Enabled = true;

                double tol = doc.ModelAbsoluteTolerance;

                Mesh combinedMesh = new Mesh();
                bool someMeshesCouldNotBeCreated = false;

                // The first preview is built before any prompt. A null result means planar breps
                // could not be made from the curves.
                var meshes = CreatePuffedMesh(curves, height, flattenDistance, draftAngle, resolution, flip, doc.ModelAbsoluteTolerance, quadRemesh);

                if (meshes == null)
                {
                    RhinoApp.WriteLine(Localization.LocalizeString("Curves must form closed planar loops.", 3828));
                    return Result.Failure;
                }

                // A null entry is a region that failed to mesh or had nothing to puff; the other
                // regions are still combined into one mesh.
                for (int i = 0; i < meshes.Length; i++)
                {
                    if (meshes[i] != null)
                        combinedMesh.Append(meshes[i]);
                    else
                        someMeshesCouldNotBeCreated = true;
                }

                if (someMeshesCouldNotBeCreated)
                {
                    RhinoApp.WriteLine(Localization.LocalizeString("Some of the meshes could not be created. This may be because the selected resolution is too low.", 4126));
                }

                conduit.SetPreview(combinedMesh);
                doc.Views.Redraw();
                RhinoDoc.ActiveDoc.Objects.UnselectAll(true);

                // The loop repeats until Enter accepts the current preview or another result ends
                // the command. Options are re-added on each pass so the Output toggle follows the
                // current QuadRemesh value.
                for (; ; )
                {
                    gn.SetCommandPrompt(string.Format(Localization.LocalizeString(
                      "Height <{0}>", 3829), height));

                    // Flip is stateful; need to clear the command options and re-add them
                    // each time.
                    gn.ClearCommandOptions();
                    gn.AddOptionDouble(Localization.LocalizeString("Flattening", 3830), ref flattenOption);
                    gn.AddOptionDouble(Localization.LocalizeString("DraftAngle", 3831), ref draftOption);
                    gn.AddOptionDouble(Localization.LocalizeString("Resolution", 3832), ref resolutionOption);
                    gn.AddOptionToggle(Localization.LocalizeString("Flip", 3833), ref flipOption);
                    gn.AddOptionToggle(Localization.LocalizeString("QuadRemesh", 3834), ref quadRemeshOption);

                    if (quadRemeshOption.CurrentValue) // Want Mesh to be default for next run
                        gn.AddOptionToggle(Localization.LocalizeString("Output", 3835), ref outputSubDOption);

                    // Because AcceptNothing is on, pressing Enter returns Nothing instead of
                    // requiring a number.
                    GetResult rc = gn.Get();

                    // The warning flag is reset on each pass so it reports only the mesh just
                    // rebuilt.
                    someMeshesCouldNotBeCreated = false;

                    if (rc == GetResult.Option)
                    {
                        flattenDistance = flattenOption.CurrentValue;
                        draftAngle = draftOption.CurrentValue;
                        resolution = resolutionOption.CurrentValue;
                        flip = flipOption.CurrentValue;
                        quadRemesh = quadRemeshOption.CurrentValue;
                        outputSubD = outputSubDOption.CurrentValue;

                        combinedMesh = new Mesh();
                        var meshesOption = CreatePuffedMesh(curves, height, flattenOption.CurrentValue, draftOption.CurrentValue, resolutionOption.CurrentValue, flipOption.CurrentValue, tol, quadRemesh);
                        for (int i = 0; i < meshesOption.Length; i++)
                        {
                            if (meshesOption[i] != null)
                                combinedMesh.Append(meshesOption[i]);
                            else
                                someMeshesCouldNotBeCreated = true;
                        }
                        conduit.SetPreview(combinedMesh);
                        doc.Views.Redraw();
                    }
                    else if (rc == GetResult.Number)
                    {
                        // A typed number changes only the height; the other values still come from
                        // the option objects.
                        height = gn.Number();

                        combinedMesh = new Mesh();
                        var meshesOption = CreatePuffedMesh(curves, height, flattenOption.CurrentValue, draftOption.CurrentValue, resolutionOption.CurrentValue, flipOption.CurrentValue, tol, quadRemesh);
                        for (int i = 0; i < meshesOption.Length; i++)
                        {
                            if (meshesOption[i] != null)
                                combinedMesh.Append(meshesOption[i]);
                            else
                                someMeshesCouldNotBeCreated = true;
                        }
                        conduit.SetPreview(combinedMesh);
                        doc.Views.Redraw();
                    }
                    else
                    {
                        // Enter accepts the preview. Any other result disables the preview and
                        // returns the getter's result, and resultMesh is not assigned.
                        if (rc == GetResult.Nothing)
                        {
                            break;
                        }

                        conduit.Enabled = false;
                        return gn.CommandResult();
                    }

                    if (someMeshesCouldNotBeCreated)
                    {
                        RhinoApp.WriteLine(Localization.LocalizeString("Some of the meshes could not be created. This may be because the selected resolution is too low.", 4127));
                    }
                }

                // The last previewed mesh becomes the result that RunCommand adds to the document.
                resultMesh = combinedMesh;
            }

            // The height needs no copy here, because the loop assigns the height parameter
            // directly.
            flattenDistance = flattenOption.CurrentValue;
            draftAngle = draftOption.CurrentValue;
            flip = flipOption.CurrentValue;
            resolution = resolutionOption.CurrentValue;
            quadRemesh = quadRemeshOption.CurrentValue;
            outputSubD = outputSubDOption.CurrentValue;

            return Result.Success;
        }

        /// <summary>
        /// Draws the preview in the overlay pass, shaded with black wires, so it shows on top of
        /// the scene.
        /// </summary>
        private class PuffCurveDisplayConduit : DisplayConduit, IDisposable
        {
            public void Dispose()
            {
                Enabled = false;
            }

            private Mesh mesh;

            public void SetPreview(Mesh mesh)
            {
                this.mesh = mesh;
            }

            protected override void DrawOverlay(DrawEventArgs e)
            {
                if (this.mesh != null)
                {
                    e.Display.DrawMeshShaded(this.mesh, new DisplayMaterial());
                    e.Display.DrawMeshWires(this.mesh, Color.Black);
                }
            }

            /// <summary>
            /// Adds the preview mesh's box to the view bounds so the preview is not clipped by the
            /// view's depth range.
            /// </summary>
            protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
            {
                var bb = this.mesh.GetBoundingBox(false);
                e.IncludeBoundingBox(bb);
            }
        }

        /// <summary>
        /// Returns one entry per planar brep, with null for regions that could not be built. It
        /// returns null for the whole call if breps cannot be created or a brep surface is not a
        /// plane. The array index follows the breps, not the input curves.
        /// </summary>
        Mesh[] CreatePuffedMesh(List<Curve> curves, double height, double flattenDistance, double draftAngle, double resolution, bool flip, double tolerance, bool quadRemesh)
        {
            var breps = Brep.CreatePlanarBreps(curves, tolerance);

            if (breps == null)
                return null;

            var byCurveMeshes = new Mesh[breps.Length];

            // A single bounding box over all regions makes the edge length, and therefore the mesh
            // density, the same in every region.
            BoundingBox bbox = BoundingBox.Empty;
            for (int i = 0; i < breps.Length; i++)
            {
                var bb = breps[i].GetBoundingBox(false);
                bbox.Union(bb);
            }

            // Example: a diagonal of 100 with resolution 3 gives 100 / 3 / 50 ≈ 0.667. Resolution
            // 20 gives 0.1, so higher resolution means shorter edges and more vertices.
            double maxEdgeLen = bbox.Diagonal.Length / resolution;
            maxEdgeLen /= 50.0;

            for (int brepIndex = 0; brepIndex < breps.Length; brepIndex++)
            {
                Mesh planarMesh = new Mesh();

                if (quadRemesh)
                {
                    var qremeshParams = new QuadRemeshParameters();
                    qremeshParams.TargetEdgeLength = maxEdgeLen;
                    qremeshParams.PreserveMeshArrayEdgesMode = 2;
                    planarMesh = Mesh.QuadRemeshBrep(breps[brepIndex], qremeshParams);
                }
                else
                {
                    var meshingParams = new MeshingParameters();
                    meshingParams.MaximumEdgeLength = maxEdgeLen;
                    // Only the first mesh returned for the brep is used.
                    planarMesh = Mesh.CreateFromBrep(breps[brepIndex], meshingParams)[0];
                }

                if (planarMesh != null)
                {
                    Plane plane = new Plane();
                    // A surface that is not a plane makes the whole call return null, and meshes
                    // already built for earlier regions are discarded.
                    if (!breps[brepIndex].Surfaces[0].TryGetPlane(out plane))
                        return null;

                    // The normal is turned to face +Z, so the puff rises upward unless Flip is
                    // set.
                    if ((plane.Normal * Vector3d.ZAxis) < 0)
                        plane.Flip();

                    // Get nake edge outline which is the same as the current points.
                    bool[] isNakedEdge = planarMesh.GetNakedEdgePointStatus();
                    List<Point3d> boundaryPts = new List<Point3d>();
                    for (int j = 0; j < isNakedEdge.Length; j++)
                    {
                        if (isNakedEdge[j])
                            boundaryPts.Add(planarMesh.Vertices.Point3dAt(j));
                    }
                    int boundaryCount = boundaryPts.Count;

                    double[] heights = new double[planarMesh.Vertices.Count];
                    double[] minDists = new double[planarMesh.Vertices.Count];

                    // Each interior vertex gets the weighted mean of its distances to all boundary
                    // vertices, with weight 1/d², which reduces to Σ(1/d) / Σ(1/d²). Example: two
                    // boundary points at distances 1 and 3 give (1 + 1/3) / (1 + 1/9) = 1.2, so
                    // the nearest edge dominates. Boundary vertices keep height 0. Each iteration
                    // writes only its own index, and the nearest distance is kept in minDists for
                    // the draft clamp.
                    Parallel.For(0, heights.Length, i =>
                    {
                        if (!isNakedEdge[i])
                        {
                            Point3d vertPt = planarMesh.Vertices.Point3dAt(i);
                            double totalWeights = 0;
                            double totalHeights = 0;
                            double minDist = double.MaxValue;
                            for (int j = 0; j < boundaryCount; j++)
                            {
                                var d = boundaryPts[j].DistanceTo(vertPt);

                                if (d < minDist)
                                    minDist = d;

                                // Use a power of 2 to quickly decrease importance of
                                // further points.
                                double weight = 1 / (d * d);

                                totalHeights += d * weight;
                                totalWeights += weight;
                            }
                            heights[i] = totalHeights / totalWeights;
                            minDists[i] = minDist;
                        }
                    });

                    // A mesh with no interior vertices has nothing to puff and is left as null.
                    double maxHeight = heights.Max();
                    if (maxHeight <= 0)
                        continue;

                    Point3d[] pts = new Point3d[planarMesh.Vertices.Count];
                    double[] newHeights = new double[planarMesh.Vertices.Count];

                    // With no flattening, newHeights refers to the same array as heights, so the
                    // raw profile is scaled directly.
                    if (flattenDistance == 0)
                    {
                        newHeights = heights;
                    }
                    else
                    {
                        // Heights are scaled so that h reaches 1 at maxHeight / (3 ·
                        // flattenDistance). Below that point, h(2 − h) rises smoothly to 1; above
                        // it, the factor stays 1 and forms a flat plateau. Example: flatten 0.5
                        // and maxHeight 10 give a multiplier of 0.15. A raw height of 4 becomes h
                        // = 0.6 and a factor of 0.84, and every raw height of 6.67 or more becomes
                        // 1. Larger flattening widens the plateau.
                        double multiplier = 3.0 * flattenDistance / maxHeight;

                        Parallel.For(0, planarMesh.Vertices.Count, i =>
                        {
                            double factor = 1.0;
                            double h = heights[i];
                            h *= multiplier;
                            if (h < 1.0)
                            {
                                // Sensitivity lowering the number after h towards 0 means more puff near side
                                factor = h * (2.0 - h);
                            }
                                
                            newHeights[i] = factor;
                        });
                    }

                    // The tallest vertex is normalised to exactly the requested height. Meshes
                    // with no interior vertices were skipped above, so the maximum is positive.
                    double heightMultiplier = height / newHeights.Max();

                    for (int j = 0; j < planarMesh.Vertices.Count; j++)
                    {
                        newHeights[j] *= heightMultiplier;
                    }

                    // The draft clamp limits each height to tan(90 − draft) times the vertex's
                    // distance to the nearest boundary vertex. Example: at 45 degrees, a vertex 2
                    // units in can rise at most 2. Because the clamp runs after normalisation, the
                    // peak can end up below the requested height.
                    if (draftAngle != 0)
                    {
                        Parallel.For(0, planarMesh.Vertices.Count, i =>
                        {
                            double maxAllowedHeight = Math.Tan((90 - draftAngle) * Math.PI / 180) * minDists[i];
                            newHeights[i] = Math.Min(newHeights[i], maxAllowedHeight);
                        });
                    }


                    for (int j = 0; j < planarMesh.Vertices.Count; j++)
                    {
                        // Each vertex moves along the plane normal by its final height, and the
                        // direction is reversed when Flip is set.
                        pts[j] = planarMesh.Vertices.Point3dAt(j) + plane.Normal * newHeights[j] * (flip ? -1 : 1);
                    }

                    // The new mesh reuses the flat mesh's faces, so its topology matches the flat
                    // mesh and only the vertex positions differ.
                    Mesh puffedMesh = new Mesh();
                    puffedMesh.Vertices.AddVertices(pts);
                    puffedMesh.Faces.AddFaces(planarMesh.Faces);
                    puffedMesh.Normals.ComputeNormals();

                    byCurveMeshes[brepIndex] = puffedMesh;
                }
            }

            return byCurveMeshes;
        }
    }
}
