/*
 * Stands in on the canvas for an object known only by its type Guid, type name and plugin info.
 * Read rebuilds the instance Guid, pivot and bounds, and adds one placeholder parameter for each
 * saved input and output chunk. Each saved input source Guid is kept as a proxy parameter. A copy
 * of the whole chunk is kept so that Write can emit the same values back. The component attributes
 * spread the grips along the left and right edges and draw a dashed white rounded box with gray
 * grip dots. None of the attributes can be picked or show message balloons.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using GH_IO;
using GH_IO.Serialization;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Parameters.Hints;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Expressions;
using Grasshopper.Kernel.Parameters.ValueLists;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;

namespace Grasshopper.Kernel.Components
{
    #region Custom Attributes

    /// <summary>
    /// Attributes for a placeholder input: it has only an input grip so wires can attach, and its
    /// pivot and bounds are assigned by the parent component's Layout.
    /// </summary>
    internal sealed class GH_PlaceholderInputAttributes : GH_Attributes<GH_PlaceholderParam>
    {
        public GH_PlaceholderInputAttributes(GH_PlaceholderParam owner) : base(owner)
        {
        }

        public override bool HasInputGrip
        {
            get { return true; }
        }
        public override bool HasOutputGrip
        {
            get { return false; }
        }

        /// <summary>
        /// Both pick overloads return false, so clicks and window selections never hit this grip.
        /// </summary>
        public override bool IsPickRegion(PointF point)
        {
            return false;
        }
        public override bool IsPickRegion(RectangleF box, GH_PickBox method)
        {
            return false;
        }

        public override bool AllowMessageBalloon
        {
            get { return false; }
        }

        protected override void Layout()
        {
            // Layout is done by parent component.
        }

        /// <summary>
        /// Only the wires channel draws anything: the wires coming in from Owner.Sources, in the
        /// default wire display, which keeps connections into the placeholder visible.
        /// </summary>
        protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
        {
            if (channel == GH_CanvasChannel.Wires)
                RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.@default);
        }
    }

    /// <summary>
    /// Output counterpart: it has only an output grip and renders nothing itself.
    /// </summary>
    internal sealed class GH_PlaceholderOutputAttributes : GH_Attributes<GH_PlaceholderParam>
    {
        public GH_PlaceholderOutputAttributes(GH_PlaceholderParam owner) : base(owner)
        {
        }

        public override bool HasInputGrip
        {
            get { return false; }
        }
        public override bool HasOutputGrip
        {
            get { return true; }
        }

        public override bool IsPickRegion(PointF point)
        {
            return false;
        }
        public override bool IsPickRegion(RectangleF box, GH_PickBox method)
        {
            return false;
        }

        public override bool AllowMessageBalloon
        {
            get { return false; }
        }

        protected override void Layout()
        {
            // Layout is done by parent component.
        }

        protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
        {
            // Nothing to see here.
        }
    }

    /// <summary>
    /// Component attributes for the placeholder body; Read assigns its pivot and bounds from the
    /// saved attributes chunk.
    /// </summary>
    internal sealed class GH_PlaceholderAttributes : GH_ComponentAttributes
    {
        public GH_PlaceholderAttributes(GH_PlaceholderComponent owner) : base((IGH_Component)owner)
        {
        }

        public override bool AllowMessageBalloon
        {
            get { return false; }
        }

        /// <summary>
        /// Bounds and Pivot just store and return the assigned value.
        /// </summary>
        public override RectangleF Bounds
        {
            get { return this._Bounds; }
            set { this._Bounds = value; }
        }

        public override PointF Pivot
        {
            get { return this._Pivot; }
            set { this._Pivot = value; }
        }

        protected override void Layout()
        {
            // Math.Max keeps the divisor at least 1 when there are no parameters; the loop then
            // does not run.
            int inputs = Owner.Params.Input.Count;
            float input_sep = Bounds.Height / Math.Max(inputs, 1);
            // Example: Bounds height 60 with three inputs gives input_sep 20, so pivots sit on the
            // left edge at Top, Top+20 and Top+40, each with zero width and height 20.
            for (int i = inputs - 1; i >= 0; i--)
            {
                IGH_Attributes att = Owner.Params.Input[i].Attributes;
                att.Pivot = new PointF(Bounds.Left, Bounds.Top + i * input_sep);
                att.Bounds = new RectangleF(att.Pivot, new SizeF(0.0f, input_sep));
            }

            int outputs = Owner.Params.Output.Count;
            float output_sep = Bounds.Height / Math.Max(outputs, 1);
            // Outputs get the same even spacing but on the right edge, so input and output counts
            // are spaced independently.
            for (int i = outputs - 1; i >= 0; i--)
            {
                IGH_Attributes att = Owner.Params.Output[i].Attributes;
                att.Pivot = new PointF(Bounds.Right, Bounds.Top + i * output_sep);
                att.Bounds = new RectangleF(att.Pivot, new SizeF(0.0f, output_sep));
            }
        }

        /// <summary>
        /// Left empty, so this call triggers no layout work.
        /// </summary>
        public override void ExpireLayout()
        {
            // Layout is done by components.
        }

        /// <summary>
        /// The body can't be picked by a point or a box, and IsTooltipRegion below shows no
        /// tooltip.
        /// </summary>
        public override bool IsPickRegion(RectangleF box, GH_PickBox method)
        {
            return false;
        }
        public override bool IsPickRegion(PointF point)
        {
            return false;
        }

        public override bool IsTooltipRegion(PointF point)
        {
            return false;
        }

        protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
        {
            switch (channel)
            {
                // Wires are drawn by the base component renderer.
                case GH_CanvasChannel.Wires:
                    base.Render(canvas, graphics, channel);
                    break;

                case GH_CanvasChannel.Objects:

                    // The grip dots are 8 by 8 circles centred on each grip point. They are
                    // painted before the body, so the white fill covers any part of a dot inside
                    // the rectangle.
                    for (int i = Owner.Params.Input.Count - 1; i >= 0; i--)
                    {
                        PointF P = Owner.Params.Input[i].Attributes.InputGrip;
                        RectangleF BoundsRec = new RectangleF(P.X - 4.0f, P.Y - 4.0f, 8.0f, 8.0f);
                        graphics.FillEllipse(Brushes.DimGray, BoundsRec);
                    }

                    for (int i = Owner.Params.Output.Count - 1; i >= 0; i--)
                    {
                        PointF P = Owner.Params.Output[i].Attributes.OutputGrip;
                        RectangleF BoundsRec = new RectangleF(P.X - 4.0f, P.Y - 4.0f, 8.0f, 8.0f);
                        graphics.FillEllipse(Brushes.DimGray, BoundsRec);
                    }

                    // The bounds are converted to an integer rectangle with corner radius 3; the
                    // path and dashed pen are disposed once drawn.
                    GraphicsPath Rec = GH_CapsuleRenderEngine.CreateRoundedRectangle(GH_Convert.ToRectangle(Bounds), 3);
                    Pen P2 = new Pen(Color.DimGray, 1.0f);
                    P2.DashStyle = DashStyle.Dash;

                    graphics.FillPath(Brushes.White, Rec);
                    graphics.DrawPath(P2, Rec);

                    Rec.Dispose();
                    P2.Dispose();

                    break;
            }
        }
    }

    #endregion

    /// <summary>
    /// A component with no registered parameters of its own; Read builds all of its parameters from
    /// saved data.
    /// </summary>
    internal sealed class GH_PlaceholderComponent : GH_Component
    {
        #region Fields

        /// <summary>
        /// The only constructor overwrites both initial values.
        /// </summary>
        Guid _objectGuid = new Guid("00000000-0000-0000-0000-111111111111");
        string _objectName = "Unspecified";
        GH_Document.PluginInfo _PluginInfo;
        /// <summary>
        /// Holds the copy of the serialized data taken by a successful Read. It is null before any
        /// read and after a failed one, and Write then returns false.
        /// </summary>
        GH_Chunk _chunk;

        #endregion

        public GH_PlaceholderComponent(Guid objectTypeGuid, string objectTypeName, GH_Document.PluginInfo plugin)
        {
            _objectGuid = objectTypeGuid;
            _objectName = objectTypeName;
            _PluginInfo = plugin;
        }

        #region Properties
        public override Guid ComponentGuid
        {
            get { return _objectGuid; }
        }

        public override string Name
        {
            get { return _objectName; }
            // The setter ignores assignments, so the recorded type name stays fixed.
            set { }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.hidden; }
        }

        internal GH_Document.PluginInfo PluginInfo
        {
            get { return _PluginInfo; }
        }
        #endregion

        public override void CreateAttributes()
        {
            // Attributes are created only once. If m_attributes is not a GH_PlaceholderAttributes
            // when Read runs, the pivot and bounds are skipped.
            if (m_attributes == null)
                m_attributes = new GH_PlaceholderAttributes(this);
        }

        public override bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            // State is cleared first, so a failed read leaves neither a stale chunk nor old
            // parameters.
            _chunk = null;
            Params.Clear();

            try
            {
                GH_Chunk root = reader as GH_Chunk;
                // Only GH_Chunk readers are accepted, because the whole chunk is copied at the
                // end; any other reader returns false.
                if (root == null) return false;

                GH_IReader main = root as GH_IReader;

                GH_IReader attr_chunk = main.FindChunk("Attributes");
                Guid component_guid = main.GetGuid("InstanceGuid");

                PointF pvt = attr_chunk.GetDrawingPointF("Pivot");
                RectangleF bounds = attr_chunk.GetDrawingRectangleF("Bounds");

                // Restores the saved instance Guid, so this component keeps the identity it had in
                // the file.
                NewInstanceGuid(component_guid);

                GH_PlaceholderAttributes ph = m_attributes as GH_PlaceholderAttributes;
                if (ph != null)
                {
                    ph.Pivot = pvt;
                    ph.Bounds = bounds;
                }

                int input_index = 0;
                while (true)
                {
                    // Chunks are looked up by consecutive index from 0; the first missing index
                    // ends the loop, so later chunks after a gap are not read.
                    GH_IReader source_chunk = main.FindChunk("param_input", input_index);
                    if (source_chunk == null) break;

                    CreateInputPlaceholder(source_chunk);

                    input_index += 1;
                    if (input_index > int.MaxValue) break;
                }

                // Output
                int output_index = 0;
                while (true)
                {
                    GH_IReader target_chunk = main.FindChunk("param_output", output_index);
                    if (target_chunk == null) break;

                    CreateOutputPlaceholder(target_chunk);

                    output_index += 1;
                    if (output_index > int.MaxValue) break;
                }

                // Listeners are told about the new parameters only after all of them are
                // registered. The catch block does the same, so parameters registered before a
                // failure are still announced.
                Params.OnParametersChanged();
                // The snapshot is taken only after a full successful parse.
                _chunk = root.CopyValuesToChunk();

                return true;

            }
            catch (Exception)
            {
                Params.OnParametersChanged();
                _chunk = null;
                return false;
            }
        }

        void CreateInputPlaceholder(GH_IReader reader)
        {
            Guid param_instance_guid = reader.GetGuid("InstanceGuid");
            // Example: SourceCount 2 reads Source 0 and Source 1 and adds each as a
            // GH_ProxyParameter holding that Guid.
            GH_PlaceholderParam input = new GH_PlaceholderParam();

            // Restore param GUID.
            input.NewInstanceGuid(param_instance_guid);

            // Read source collection.
            int source_count = reader.GetInt32("SourceCount");
            for (int i = 0; i < source_count; i++)
            {
                Guid source_id = reader.GetGuid("Source", i);
                GH_ProxyParameter psrc = new GH_ProxyParameter(source_id);
                input.AddSource(psrc);
            }

            // Replace attributes.
            input.Attributes = new GH_PlaceholderInputAttributes(input);

            // The input is registered last, after its Guid, sources and attributes are set.
            Params.RegisterInputParam(input);
        }

        void CreateOutputPlaceholder(GH_IReader reader)
        {
            // Outputs restore only their instance Guid; no sources are read for them.
            Guid param_instance_guid = reader.GetGuid("InstanceGuid");
            GH_PlaceholderParam output = new GH_PlaceholderParam();

            output.NewInstanceGuid(param_instance_guid);

            // Replace attributes.
            output.Attributes = new GH_PlaceholderOutputAttributes(output);

            Params.RegisterOutputParam(output);
        }

        public override bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            // Copies the captured values straight into the writer, so the saved data is written
            // back as it was read instead of being rebuilt from current state.
            if (_chunk != null)
            {
                (writer as GH_Chunk).CopyValuesFromChunk(this._chunk);
                return true;
            }
            return false;
        }



        #region Solution

        /// <summary>
        /// Left empty on purpose: no parameters are registered here because Read creates them.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Turns off gap logic and writes no data, so the placeholder's outputs stay empty.
            DA.DisableGapLogic();
        }

        #endregion

    }

    internal sealed class GH_PlaceholderParam : GH_Param<IGH_Goo>
    {
        /// <summary>
        /// Empty name, nickname, description, category and subcategory, with tree access, so each
        /// input can hold any IGH_Goo data structure.
        /// </summary>
        public GH_PlaceholderParam()
            : base(String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, GH_ParamAccess.tree)
        { }

        public override Guid ComponentGuid
        {
            // A fixed type Guid that is shared by every placeholder parameter.
            get { return new Guid("00000000-0000-1111-0000-000000000000"); }
        }

        public override GH_Exposure Exposure
        {
            // Hidden, like the component.
            get { return GH_Exposure.hidden; }
        }
    }
}
