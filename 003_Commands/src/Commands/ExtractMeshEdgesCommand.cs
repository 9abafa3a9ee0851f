/*
 * Asks the user for a mesh, then finds one set of its topology edges: unwelded edges, edges whose
 * two face normals meet within an angle range, or naked edges. The view model stores the chosen
 * edge indices in one list, draws them as highlight lines, and keeps its settings bound to an Eto
 * panel or to command-line options. Any property change reruns UpdateView, which rebuilds the list
 * and redraws. After a successful dialog or prompt, the command saves the settings. It then either
 * selects the edges as sub-objects or adds the highlight lines to the document.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Eto.Drawing;
using Eto.Forms;

namespace Commands.Commands
{
    /// <summary>
    /// Holds the extraction settings and the chosen mesh, and owns the panel and the highlight
    /// geometry that show the current result.
    /// </summary>
    class ExtractMeshEdgesViewModel : ViewModel
    {
        /// <summary>
        /// Created in the constructor with this object as its DataContext, so its bindings read and
        /// write the properties below.
        /// </summary>
        readonly ExtractMeshEdgesDlg m_dlg;

        readonly Rhino.RhinoDoc m_doc;
        readonly Mesh m_mesh;
        readonly ObjRef m_objref;

        double m_less_than_angle_degrees;
        double m_greater_than_angle_degrees;
        /// <summary>
        /// 0 means unwelded, 1 means break angle and 2 means naked, matching the order of the radio
        /// buttons and of the command-line list; any other value makes UpdateView keep whatever the
        /// list already held.
        /// </summary>
        int m_extract_by;
        bool m_b_join_results;
        /// <summary>
        /// Fixed at construction; it picks the dialog title, the button text and the headings, and
        /// it hides the join option in both the dialog and the command line.
        /// </summary>
        readonly bool m_b_select_only;

        public double LessThanAngleDegrees
        {
            get { return m_less_than_angle_degrees; }
            set { SetProperty(value, ref m_less_than_angle_degrees); }
        }

        public double GreaterThanAngleDegrees
        {
            get { return m_greater_than_angle_degrees; }
            set { SetProperty(value, ref m_greater_than_angle_degrees); }
        }

        public int ExtractBy
        {
            get { return m_extract_by; }
            set { SetProperty(value, ref m_extract_by); }
        }

        public bool JoinResults
        {
            get { return m_b_join_results; }
            set { SetProperty(value, ref m_b_join_results); }
        }

        /// <summary>
        /// Edge lines built from m_index_array; UpdateView, Dialog, CommandLine and the edge picker
        /// toggle Enabled to show or hide them, and AddDisplayLinesToDoc hands them on to be turned
        /// into document geometry.
        /// </summary>
        readonly HilightMesh m_hilights = new();

        public HilightMesh GetHilights => m_hilights;

        /// <summary>
        /// The PropertyChanged handler is attached last, so assigning the fields here triggers no
        /// recompute; the caller must call UpdateView once to build the first highlight.
        /// </summary>
        public ExtractMeshEdgesViewModel(
          Rhino.RhinoDoc doc, ObjRef objref, Mesh mesh,
          double lessThanAngleDegrees, double greaterThanAngleDegrees, int extractBy,
          bool joinResults, bool bSelectOnly)
        {
            m_less_than_angle_degrees = lessThanAngleDegrees;
            m_greater_than_angle_degrees = greaterThanAngleDegrees;
            m_extract_by = extractBy;
            m_b_join_results = joinResults;

            m_doc = doc;
            m_mesh = mesh;
            m_objref = objref;
            m_b_select_only = bSelectOnly;
            m_index_array = new List<int>();

            // The panel's starting spin-box increment comes from the less-than angle through
            // GetIncrement.
            m_dlg = new ExtractMeshEdgesDlg(ExtractMeshFacesByEdgeLengthViewModel.GetIncrement(m_less_than_angle_degrees), bSelectOnly);
            m_dlg.DataContext = this;
            // Run after DataContext is assigned, because ExtractByChanged reads the view model
            // from it; this sets whether the angle table starts enabled.
            m_dlg.ExtractByChanged();

            // Every property change, whether from the bound controls, the command-line options or
            // the edge picker, rebuilds the edge list and the highlights.
            PropertyChanged += (sender, e) =>
            {
                UpdateView();
            };
        }

        /// <summary>
        /// Keeps the topology edges whose first two connected faces have normals between
        /// GreaterThanAngleDegrees and LessThanAngleDegrees, inclusive at both ends. For example,
        /// with 10 and 60, an edge between faces at 45 degrees is kept, while a coplanar edge (0)
        /// or a right-angle edge (90) is not. If the greater-than value exceeds the less-than
        /// value, nothing is kept.
        /// </summary>
        void MakeBreakAngleEdgeList()
        {
            m_index_array.Clear();
            if (m_mesh is null)
                return;


            // check for & fix face normals zero length case
            if (m_mesh.Faces.Count != m_mesh.FaceNormals.Count)
            {
                // If the normals cannot be computed, or their count still differs from the face
                // count, the list stays empty.
                if (!m_mesh.FaceNormals.ComputeFaceNormals())
                    return;
                if (m_mesh.Faces.Count != m_mesh.FaceNormals.Count)
                    return;
            }


            var top_edge_count = m_mesh.TopologyEdges.Count;
            for (int i = 0; i < top_edge_count; i++)
            {
                var edge_faces = m_mesh.TopologyEdges.GetConnectedFaces(i);

                // Naked edges have no second face to compare with, so they never count as
                // break-angle edges.
                if (2 > edge_faces.Length)
                    continue;

                var face_0_normal = m_mesh.FaceNormals[edge_faces[0]];
                var face_1_normal = m_mesh.FaceNormals[edge_faces[1]];

                // Added quasi null normal checking to avoid very problematic code when calculating dot product
                if (Math.Abs(face_0_normal.Length) < Rhino.RhinoMath.ZeroTolerance)
                    continue;

                if (Math.Abs(face_1_normal.Length) < Rhino.RhinoMath.ZeroTolerance)
                    continue;

                // This is the dot between unit vectors so should be in range [-1.0 : 1.0]
                // But I clamp just in case of floating point precision errors
                double dot = face_0_normal * face_1_normal / (face_0_normal.Length * face_1_normal.Length);
                if (dot > 1.0)
                    dot = 1.0;
                else if (dot < -1.0)
                    dot = -1.0;

                // Acos of the clamped cosine gives 0 to 180 degrees; for example, normals (0,0,1)
                // and (0,1,0) have a dot of 0, which gives 90.
                var angle = Rhino.RhinoMath.ToDegrees(Math.Acos(dot));

                if (GreaterThanAngleDegrees > angle || angle > LessThanAngleDegrees)
                    continue;

                m_index_array.Add(i);
            }
        }

        /// <summary>
        /// Adds every edge with fewer than two faces. For an edge shared by faces, it looks up
        /// which mesh vertex each face uses at each end of the edge, and adds the edge only if the
        /// two faces share no mesh vertex there.
        /// </summary>
        void MakeUnweldedEdgeList()
        {
            m_index_array.Clear();
            if (m_mesh is null)
                return;

            int topEdgeCount = m_mesh.TopologyEdges.Count;
            int topVertIL = -1, topVertJL = -1, topVertIR = -1, topVertJR = -1;
            for (int topEdgeIndex = 0; topEdgeIndex < topEdgeCount; topEdgeIndex++)
            {
                // Get the Mesh faces that share this particular topological edge
                int[] topFaces = m_mesh.TopologyEdges.GetConnectedFaces(topEdgeIndex);

                // An edge with only one topological face is always included
                // in the list of unwelded edges
                if (2 > topFaces.Length)
                {
                    m_index_array.Add(topEdgeIndex);
                    continue;
                }

                var edgePair = m_mesh.TopologyEdges.GetTopologyVertices(topEdgeIndex);

                // Get the mesh vertices that are associated with the two topological vertices of this 
                // topological edge
                var meshVertsI = m_mesh.TopologyVertices.MeshVertexIndices(edgePair.I);
                var meshVertsJ = m_mesh.TopologyVertices.MeshVertexIndices(edgePair.J);

                // If each topological vertex has either zero or one Mesh vertices then
                // the edge should not be included in the list of unwelded edges.
                // If at least one of the topological vertices has 2 or more Mesh vertices 
                // associated with it then we can test for overlapping Mesh vertices.
                if (2 > meshVertsI.Length && 2 > meshVertsJ.Length)
                    continue;

                MeshFace leftFace = m_mesh.Faces[topFaces[0]];
                MeshFace rightFace = m_mesh.Faces[topFaces[1]];
                // Checks all four corners; in RhinoCommon a triangle repeats its third vertex as
                // the fourth, so the repeated corner just finds the same vertex again.
                for (int i = 0; i < 4; i++)
                {
                    if (edgePair.I == m_mesh.TopologyVertices.TopologyVertexIndex(leftFace[i]))
                        topVertIL = leftFace[i];
                    else if (edgePair.J == m_mesh.TopologyVertices.TopologyVertexIndex(leftFace[i]))
                        topVertJL = leftFace[i];
                }
                for (int i = 0; i < 4; i++)
                {
                    if (edgePair.I == m_mesh.TopologyVertices.TopologyVertexIndex(rightFace[i]))
                        topVertIR = rightFace[i];
                    else if (edgePair.J == m_mesh.TopologyVertices.TopologyVertexIndex(rightFace[i]))
                        topVertJR = rightFace[i];
                }

                if (topVertIL != topVertIR && topVertJL != topVertJR && topVertJL != topVertIR &&
                    topVertIL != topVertJR)
                {
                    m_index_array.Add(topEdgeIndex);
                }
            }
        }

        /// <summary>
        /// An edge counts as naked when it has at most one connected face, so edges with no faces
        /// are included too.
        /// </summary>
        void MakeNakedEdgeList()
        {
            m_index_array.Clear();
            if (m_mesh is null)
                return;

            var top_edge_count = m_mesh.TopologyEdges.Count;
            for (int i = 0; i < top_edge_count; i++)
            {
                var faces = m_mesh.TopologyEdges.GetConnectedFaces(i);
                if (1 >= faces.Length)
                {
                    // Found a naked edge
                    m_index_array.Add(i);
                }
            }
        }

        /// <summary>
        /// Topology edge indices in ascending order; the three Make methods fill it, and
        /// UpdateView, SelectEdgesInModel and the highlights read it.
        /// </summary>
        readonly List<int> m_index_array;

        /// <summary>
        /// Clears the document selection and hides the highlights before rebuilding, so the old
        /// highlight does not show while the list changes; it then reports the count on the prompt
        /// and shows the new lines.
        /// </summary>
        public void UpdateView()
        {
            m_doc.Objects.UnselectAll();
            m_hilights.Enabled = false;
            switch (m_extract_by)
            {
                case 0:
                    MakeUnweldedEdgeList();
                    break;
                case 1:
                    MakeBreakAngleEdgeList();
                    break;
                case 2:
                    MakeNakedEdgeList();
                    break;
            }

            RhinoApp.SetCommandPrompt(string.Format(Localization.LocalizeString("Selected {0} edges", 475), m_index_array.Count));
            m_hilights.MakeEdgeLines(m_mesh, m_index_array, true);
            m_hilights.Enabled = true;
            m_doc.Views.Redraw();
        }

        /// <summary>
        /// Fails if the picked object is gone or the list is empty; otherwise it selects each edge
        /// until SelectSubObject returns something other than 2.
        /// </summary>
        public Result SelectEdgesInModel()
        {
            var mesh_object = m_objref?.Object();
            if (mesh_object is null)
                return Result.Failure;
            int count = m_index_array.Count;
            if (count == 0)
                return Result.Failure;
            // Starting at 2 lets the loop run; the loop continues only while every call returns 2.
            int addSelect = 2;
            int i;
            for (i = 0; i < count && 2 == addSelect; i++)
            {
                var component_index = new ComponentIndex(ComponentIndexType.MeshTopologyEdge, m_index_array[i]);
                addSelect = mesh_object.SelectSubObject(component_index, true, true, true);
            }
            m_doc.Views.Redraw();
            // The first call that did not return 2 ends the loop and makes the result Failure,
            // even if earlier edges were already selected.
            if (2 != addSelect)
                return Result.Failure;
            return Result.Success;
        }

        /// <summary>
        /// Reference objects do not lend their own attributes; the new lines get the document
        /// defaults instead.
        /// </summary>
        public Result AddDisplayLinesToDoc()
        {
            var mesh_object = m_objref?.Object();
            if (mesh_object is null || mesh_object.Attributes is null)
                return Result.Failure;
            var attributes = mesh_object.Attributes;
            if (mesh_object.IsReference)
                attributes = m_doc.CreateDefaultAttributes();

            // The conversion and the optional joining of the highlight lines are done by the
            // shared helper on the draft-angle view model.
            return ExtractMeshFacesByDraftAngleViewModel.AddDisplayLinesToDoc(attributes, m_doc, GetHilights, JoinResults);
        }

        /// <summary>
        /// Shows the panel semi-modally and hides the highlights afterwards, whatever the result,
        /// so they do not stay on screen once the dialog closes.
        /// </summary>
        public Result Dialog()
        {
            var dialog = new CommandDialog
            {
                Title = m_b_select_only ? Localization.LocalizeString("Select Mesh Edges", 510) : Localization.LocalizeString("Extract Mesh Edges", 511)
            };
            dialog.Content = m_dlg;
            dialog.DefaultButton.Text = m_b_select_only ? Localization.LocalizeString("Select",337) : Localization.LocalizeString("Extract",434);
            var rc = dialog.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
            m_hilights.Enabled = false;
            m_doc.Views.Redraw();
            return rc;
        }

        /// <summary>
        /// Lets the user either type a limit, which is clamped to 0..180, or pick a mesh edge whose
        /// face angle becomes the new limit; bGreaterThan chooses which limit is set.
        /// </summary>
        public Result GetAngleBetweenFaceNormalsForEdge(bool bGreaterThan)
        {
            m_hilights.Enabled = false;
            m_doc.Views.Redraw();

            using (var go = new GetObject())
            {
                go.SetCommandPrompt(Localization.LocalizeString("Select mesh edge", 415));
                go.GeometryFilter = ObjectType.MeshEdge;
                go.AcceptNumber(true, true);
                // Enter with no input leaves the loop without changing the limit.
                go.AcceptNothing(true);
                if (bGreaterThan)
                {
                    go.SetCommandPromptDefault(string.Format(Localization.LocalizeString("GreaterThanAngleDegrees: {0}", 476), GreaterThanAngleDegrees));
                    go.SetDefaultNumber(GreaterThanAngleDegrees);
                }
                else
                {
                    go.SetCommandPromptDefault(string.Format(Localization.LocalizeString("LessThanAngleDegrees: {0}", 477), LessThanAngleDegrees));
                    go.SetDefaultNumber(LessThanAngleDegrees);
                }

                var rc = Result.Cancel;
                var get_rc = GetResult.Object;
                // The loop repeats while the user picks objects that give no angle: non-edge
                // components, meshes that cannot be read, or edges with fewer than two faces.
                while (GetResult.Object == get_rc)
                {
                    m_doc.Objects.UnselectAll();
                    m_doc.Views.Redraw();
                    get_rc = go.Get();
                    rc = go.CommandResult();
                    if (GetResult.Number == get_rc)
                    {
                        double number = go.Number();
                        // Clamped to the same 0..180 range that the panel's spin boxes allow; for
                        // example, 200 becomes 180.
                        if (number < 0.0)
                            number = 0.0;
                        else if (number > 180.0)
                            number = 180.0;
                        // Assigning through the property raises PropertyChanged, so the highlight
                        // updates at once.
                        if (bGreaterThan)
                            GreaterThanAngleDegrees = number;
                        else
                            LessThanAngleDegrees = number;
                        break;
                    }
                    if (GetResult.Object == get_rc)
                    {
                        var mesh = go.Object(0).Mesh();
                        if (mesh is not null)
                        {
                            // check for & fix zero length normals
                            if (mesh.Faces.Count != mesh.FaceNormals.Count)
                            {
                                if (!mesh.FaceNormals.ComputeFaceNormals())
                                    return Result.Failure;
                                if (mesh.Faces.Count != mesh.FaceNormals.Count)
                                    return Result.Failure;
                            }


                            var stc = go.Object(0).GeometryComponentIndex;
                            if (ComponentIndexType.MeshTopologyEdge == stc.ComponentIndexType)
                            {
                                var face_index = mesh.TopologyEdges.GetConnectedFaces(stc.Index);
                                if(2 > face_index.Length)
                                {
                                    RhinoApp.WriteLine(Localization.LocalizeString("Edge must have at least 2 faces associated with it.", 416));
                                    continue;
                                }
                                var normal0 = mesh.FaceNormals[face_index[0]];
                                var normal1 = mesh.FaceNormals[face_index[1]];
                                // An unset normal ends the loop and leaves the limit unchanged.
                                if (Vector3f.Unset == normal0 || Vector3f.Unset == normal1)
                                    break;
                                // The cosine is clamped to [-1, 1], as in MakeBreakAngleEdgeList, so
                                // a value slightly past ±1 cannot give NaN.
                                var angle = Math.Acos(RhinoMath.Clamp(normal0 * normal1 / (normal0.Length * normal1.Length), -1.0, 1.0));
                                if (bGreaterThan)
                                    GreaterThanAngleDegrees = RhinoMath.ToDegrees(angle);
                                else
                                    LessThanAngleDegrees = RhinoMath.ToDegrees(angle);
                                break;
                            }
                        }
                    }
                }

                // Clears the prompt and rebuilds the view, because the highlights were hidden at
                // the start of the method.
                RhinoApp.SetCommandPrompt(string.Empty);
                UpdateView();
                return rc;
            }
        }

        /// <summary>
        /// Runs the scripted option prompt until Enter, cancel or another non-success result ends
        /// it; the options are rebuilt on every pass, so their shown values and the angle options
        /// always match the current settings.
        /// </summary>
        public Result CommandLine()
        {
            var rc = Result.Success;

            using (var go = new GetOption())
            {
                go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 417));
                go.AcceptNothing(true);
                while (rc == Result.Success)
                {
                    // Reset to -1 on every pass, so an option that was not added this time can
                    // never match the index of the chosen option.
                    int idxGreaterThanAngleOption = -1;
                    int idxLessThanAngleOption = -1;
                    int idxExtractByOption = -1;
                    int idxJoinResultsOption = -1;

                    var edge_types = new List<LocalizeStringPair>(3)
                    {
                        Localization.LocalizeCommandOptionValue("Unwelded", 391),
                        Localization.LocalizeCommandOptionValue("BreakAngle", 390),
                        Localization.LocalizeCommandOptionValue("Naked", 2264)
                    };

                    var join_toggle = new OptionToggle(JoinResults,
                        Localization.LocalizeCommandOptionValue("No", 392),
                        Localization.LocalizeCommandOptionValue("Yes", 404));

                    go.ClearCommandOptions();
                    if (!m_b_select_only)
                    {
                        idxExtractByOption = go.AddOptionList(Localization.LocalizeCommandOptionName("ExtractBy", 231), edge_types, ExtractBy);
                    }
                    else
                    {
                        idxExtractByOption = go.AddOptionList(Localization.LocalizeCommandOptionName("SelectBy", 232), edge_types, ExtractBy);
                    }

                    // The angle limits are offered only in break-angle mode; choosing one runs the
                    // edge or number prompt.
                    if (1 == ExtractBy) // break angle edges
                    {
                        idxGreaterThanAngleOption = go.AddOption(Localization.LocalizeCommandOptionName("GreaterThanAngle", 233), GreaterThanAngleDegrees.ToString(CultureInfo.InvariantCulture));
                        idxLessThanAngleOption = go.AddOption(Localization.LocalizeCommandOptionName("LessThanAngle", 234), LessThanAngleDegrees.ToString(CultureInfo.InvariantCulture));
                    }
                    if (!m_b_select_only)
                    {
                        idxJoinResultsOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("JoinResults", 235), ref join_toggle);
                    }

                    var get_rc = go.Get();
                    // Enter ends the loop with the settings as they are.
                    rc = GetResult.Nothing == get_rc ? Result.Success : go.CommandResult();

                    // if it was not successful, we're done
                    if (rc != Result.Success)
                        continue;

                    // option  
                    if (GetResult.Option == get_rc && go.Option() is not null)
                    {
                        if (idxGreaterThanAngleOption == go.Option().Index)
                            GetAngleBetweenFaceNormalsForEdge(true);
                        else if (idxLessThanAngleOption == go.Option().Index)
                            GetAngleBetweenFaceNormalsForEdge(false);
                        else if (idxExtractByOption == go.Option().Index)
                            ExtractBy = go.Option().CurrentListOptionIndex;
                        else if (idxJoinResultsOption == go.Option().Index)
                            JoinResults = join_toggle.CurrentValue;
                    }

                    // esc or nothing
                    if (GetResult.Cancel == get_rc || GetResult.Nothing == get_rc)
                    {
                        // Only Nothing can get here; a cancel has already left the loop through
                        // the check above.
                        break;
                    }
                }

                // The highlights are hidden on every way out, so the command's final step works
                // from m_index_array, not from what was on screen.
                m_hilights.Enabled = false;
                m_doc.Views.Redraw();
                return rc;
            }
        }
    }

    /// <summary>
    /// Eto panel whose controls bind to the view model through DataContext; it holds no settings of
    /// its own.
    /// </summary>
    class ExtractMeshEdgesDlg : Panel
    {
        readonly TableLayout m_angle_table;

        public ExtractMeshEdgesDlg(double startingIncrement, bool bSelectOnly)
        {
            var layout_radioBrk = new RadioButtonList();
            layout_radioBrk.Items.Add(Localization.LocalizeString("Unwelded", 426));
            layout_radioBrk.Items.Add(Localization.LocalizeString("Break angle", 427));
            layout_radioBrk.Items.Add(Localization.LocalizeString("Naked", 2193));
            layout_radioBrk.SelectedIndexBinding.BindDataContext((ExtractMeshEdgesViewModel m) => m.ExtractBy);
            layout_radioBrk.Orientation = Orientation.Vertical;
            // Each radio change also turns the angle table on or off.
            layout_radioBrk.SelectedIndexChanged += (sender, e) =>
            {
                ExtractByChanged();
            };

            // A single increment control drives the step size of both angle spin boxes.
            var increment_edit = new NumericUpDownByOrderOfMagnitude();
            increment_edit.SetBaseValue(startingIncrement);

            var greater_then_angle_edit = new NumericUpDownWithUnitParsing(true);
            greater_then_angle_edit.BindDataContext(c => c.Value, (ExtractMeshEdgesViewModel m) => m.GreaterThanAngleDegrees);
            greater_then_angle_edit.DecimalPlaces = 5;
            greater_then_angle_edit.MinValue = 0;
            greater_then_angle_edit.MaxValue = 180;
            greater_then_angle_edit.Increment = increment_edit.Value;
            increment_edit.ValueChanged += (sender, args) =>
            {
                greater_then_angle_edit.Increment = increment_edit.Value;
            };

            string pick_label = Localization.LocalizeString("Select edge", 428);
            var pick_angle_button = new Button { Text = pick_label };
            // The pick runs through PushPickButton, and its callback asks the view model to
            // measure a picked edge for the greater-than limit.
            pick_angle_button.Click += (sender, e) =>
            {
                this.PushPickButton((s, e2) => { AngleBetweenFaceNormalsForEdge(true); });
            };

            var less_then_angle_edit = new NumericUpDownWithUnitParsing(true);
            less_then_angle_edit.BindDataContext(c => c.Value, (ExtractMeshEdgesViewModel m) => m.LessThanAngleDegrees);
            less_then_angle_edit.DecimalPlaces = 5;
            less_then_angle_edit.MinValue = 0;
            less_then_angle_edit.MaxValue = 180;
            less_then_angle_edit.Increment = increment_edit.Value;
            increment_edit.ValueChanged += (sender, args) =>
            {
                less_then_angle_edit.Increment = increment_edit.Value;
            };

            var pick_angle_button2 = new Button { Text = pick_label };
            pick_angle_button2.Click += (sender, e) =>
            {
                this.PushPickButton((s, e2) => { AngleBetweenFaceNormalsForEdge(false); });
            };

            var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.WindowMargin);

            // Holds both angle rows and the increment row, so ExtractByChanged can disable them
            // together outside break-angle mode.
            m_angle_table = new TableLayout
            {
                Spacing = spacing,
                Rows =
                {
                    new TableRow(new TableCell(new Label {Text=Localization.LocalizeString("Greater than", 303), VerticalAlignment = VerticalAlignment.Center}), new TableCell(greater_then_angle_edit, true), pick_angle_button),
                    new TableRow(new TableCell(new Label {Text=Localization.LocalizeString("Less than", 305), VerticalAlignment = VerticalAlignment.Center}), less_then_angle_edit, pick_angle_button2),
                    new TableRow(new TableCell(new Label {Text=Localization.LocalizeString("Increment", 331), VerticalAlignment = VerticalAlignment.Center}), increment_edit,new TableCell())
                }
            };

            layout_radioBrk.Spacing = spacing;

            var heading_text = Localization.LocalizeString("Extract edges by", 332);
            if (bSelectOnly)
                heading_text = Localization.LocalizeString("Select edges by", 353);

            var layout = new StackLayout
            {
                Spacing = 2 * spacing.Height,
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                Items =
                {
                    new StackLayout
                    {
                        Spacing = spacing.Height,
                        Items =
                        {
                            new Label{Text=heading_text},
                            layout_radioBrk
                        }
                    },
                    m_angle_table
                }
            };

            // Joining applies only to extracted lines, so the check box is left out in select-only
            // mode.
            if (!bSelectOnly)
            {
                var join_checkbox = new CheckBox { Text = Localization.LocalizeString("Join results", 433) };
                join_checkbox.CheckedBinding.BindDataContext((ExtractMeshEdgesViewModel m) => m.JoinResults);
                layout.Items.Add(join_checkbox);
            }

            this.Content = layout;
        }

        /// <summary>
        /// Does nothing until the view model is set as DataContext, which is why the view model
        /// calls this itself after assigning it.
        /// </summary>
        public void ExtractByChanged()
        {
            ExtractMeshEdgesViewModel vm = this.DataContext as ExtractMeshEdgesViewModel;
            if (vm is not null)
            {
                bool b = (vm.ExtractBy == 1);
                this.m_angle_table.Enabled = b;
            }
        }

        void AngleBetweenFaceNormalsForEdge(bool bGreaterThan)
        {
            (DataContext as ExtractMeshEdgesViewModel)?.GetAngleBetweenFaceNormalsForEdge(bGreaterThan);
        }
    }

    /// <summary>
    /// Command entry point: it reads the saved settings, picks the mesh, runs the view model and
    /// writes the settings back on success.
    /// </summary>
    public class ExtractMeshEdgesCommand : Rhino.Commands.Command
    {
        /// <summary>
        /// When true, the command selects the edges instead of adding lines, and the view model
        /// switches its texts and hides the join option.
        /// </summary>
        protected bool BSelectOnly;

        public override string EnglishName => LOC.COMMANDNAME("ExtractMeshEdges");

        /// <summary>
        /// Persisted between runs; with both defaults at 0, break-angle mode keeps only edges whose
        /// faces meet at exactly 0 degrees.
        /// </summary>
        public double LessThanAngleDegrees
        {
            get => Settings.GetDouble("LessThanAngleDegrees", 0);
            set => Settings.SetDouble("LessThanAngleDegrees", value);
        }
        public double GreaterThanAngleDegrees
        {
            get => Settings.GetDouble("GreaterThanAngleDegrees", 0);
            set => Settings.SetDouble("GreaterThanAngleDegrees", value);
        }
        public int ExtractBy
        {
            get => Settings.GetInteger("ExtractBy", 0);
            set => Settings.SetInteger("ExtractBy", value);
        }

        public bool JoinResults
        {
            get => Settings.GetBool("JoinResults", false);
            set => Settings.SetBool("JoinResults", value);
        }

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {

            // Records the already selected non-mesh objects before the mesh pick, so select-only
            // mode can reselect them after the edges are chosen.
            var enumerator_settings = new ObjectEnumeratorSettings();
            enumerator_settings.SelectedObjectsFilter = true;
            enumerator_settings.ObjectTypeFilter = ObjectType.AnyObject;
            var selected_objects = doc.Objects.GetObjectList(enumerator_settings).ToList();
            var extra_objects = new List<RhinoObject>(selected_objects.Count);
            foreach (var ob in selected_objects)
            {
                if (ObjectType.Mesh != ob.ObjectType)
                    extra_objects.Add(ob);
            }

            using var go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 478));
            go.GeometryFilter = ObjectType.Mesh;
            var get_rc = go.Get();
            ObjRef objref;
            Mesh mesh;
            if (get_rc == GetResult.Object && go.Objects().Length > 0)
            {
                objref = go.Object(0);
                if (objref is null)
                    return Result.Failure;
                mesh = objref.Mesh();
                if (mesh is null)
                    return Result.Failure;
                // The mesh selection is cleared so that only the highlight shows which edges are
                // chosen.
                doc.Objects.UnselectAll();
                doc.Views.Redraw();
            }
            else
                return Result.Cancel;

            var vm = new ExtractMeshEdgesViewModel(doc, objref, mesh,
              LessThanAngleDegrees, GreaterThanAngleDegrees, ExtractBy,
              JoinResults, BSelectOnly);
            // Builds the first highlight, because the view model's constructor does not.
            vm.UpdateView();

            // Scripted runs use command-line options; interactive runs use the dialog.
            Result rc = RunMode.Scripted == mode ? vm.CommandLine() : vm.Dialog();
            // A cancelled or failed session leaves the saved settings unchanged.
            if (rc != Result.Success)
                return rc;

            LessThanAngleDegrees = vm.LessThanAngleDegrees;
            GreaterThanAngleDegrees = vm.GreaterThanAngleDegrees;
            ExtractBy = vm.ExtractBy;
            JoinResults = vm.JoinResults;

            if (BSelectOnly)
            {
                foreach (var ob in extra_objects)
                    ob.Select(true);
                rc = vm.SelectEdgesInModel();
            }
            else
                rc = vm.AddDisplayLinesToDoc();
            return rc;
        }
    }
}
