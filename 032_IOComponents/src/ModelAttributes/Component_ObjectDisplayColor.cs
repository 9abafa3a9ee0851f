/*
 * Three Grasshopper components that each build one kind of object attribute bundle: display
 * colour, display mode or drafting. Each SolveInstance reads an optional incoming bundle and
 * optional per-field inputs. It starts from the incoming bundle's attributes, or from defaults
 * when there is none, and overwrites only the fields whose inputs carried a value. The display
 * colour and display mode components then check the resulting source value. Finally each component
 * writes the merged bundle and every one of its fields to outputs that mirror the inputs, so a
 * bundle can be split apart and rebuilt in one step.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.DocObjects;
using System.Drawing;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Builds or edits a display colour bundle from an optional existing bundle, a colour source
    /// and a colour.
    /// </summary>
    public class Component_ObjectDisplayColor : Display.ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Grasshopper uses ComponentGuid to identify this component in saved definitions, so
        /// changing it breaks files that already contain the component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("7fe5b7ab-f156-48e2-bc80-b97a046e109f");
        protected override Bitmap Icon => _icon24x24;
        /// <summary>
        /// Static, so the icon is loaded once for the class rather than once per component
        /// instance.
        /// </summary>
        private static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DisplayColorAttribute");
        public Component_ObjectDisplayColor() : base("Display Colour", "Display Colour", "Object display colour attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DisplayAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// SolveInstance reads these inputs by Param.Name, walking this array with a counter, so
        /// the order of the entries must match the order of the TryGetData calls. The Source
        /// description formats each enum member with "D", which prints its numeric value, so the
        /// tooltip numbers follow the enum itself.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplayColor { Name = "Display Colour", NickName = "Dc", Description = "Object Display Colour", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Source",
                NickName = "S",
                Description = $"Colour Source:\r\n" +
                              $"{ObjectColorSource.ColorFromLayer:D}) By Layer\r\n" +
                              $"{ObjectColorSource.ColorFromObject:D}) By Object\r\n" +
                              $"{ObjectColorSource.ColorFromMaterial:D}) By Material\r\n" +
                              $"{ObjectColorSource.ColorFromParent:D}) By Parent",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour { Name = "Colour", NickName = "C", Description = "Colour", Optional = true }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Outputs => outputs;
        /// <summary>
        /// Same order and names as the inputs, so the outputs can feed straight into another
        /// instance of this component.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplayColor{ Name = "Display Colour", NickName = "Dc", Description = "Object Display Colour" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Source",
                NickName = "S",
                Description = $"Colour Source:\r\n" +
                              $"{ObjectColorSource.ColorFromLayer:D}) By Layer\r\n" +
                              $"{ObjectColorSource.ColorFromObject:D}) By Object\r\n" +
                              $"{ObjectColorSource.ColorFromMaterial:D}) By Material\r\n" +
                              $"{ObjectColorSource.ColorFromParent:D}) By Parent"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour{ Name = "Colour", NickName = "C", Description= "Colour"}, ParamRelevance.Primary)
        };

        /// <summary>
        /// If the first input cannot be read, the method returns before any output is set.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int p = 0;
            if (!TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDisplayColor iColor)) return;
            // The integer arrives as a nullable ObjectColorSource and is not checked here. The
            // check is made after merging, so it covers both this input and a source carried by
            // the incoming bundle.
            TryGetData(DA, inputs[p++].Param.Name, out ObjectColorSource? source);
            TryGetData(DA, inputs[p++].Param.Name, out Color? value);

            // The incoming bundle may be null even when reading succeeds. A fresh Attributes
            // instance is then used, so the Source and Colour inputs alone can build a bundle.
            GH_ObjectDisplayColor.Attributes attributes = iColor?.ToAttributes() ?? new GH_ObjectDisplayColor.Attributes();
            // Only supplied inputs override the copied fields; an empty input keeps the bundle's
            // existing value.
            if (source.HasValue) attributes.Source = source.Value;
            if (value.HasValue) attributes.Value = value.Value;

            // Enum.IsDefined rejects any integer that is not a declared ObjectColorSource member.
            // For example, an integer source with no matching member reports an error and the
            // method returns with no outputs set.
            if (!Enum.IsDefined(typeof(ObjectColorSource), attributes.Source))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{attributes.Source}' is not a valid color source value");
                return;
            }

            int q = 0;
            // Each output value is passed as a lambda built from the merged attributes, so all
            // three outputs describe the same final state.
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Source);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Value);
        }
    }

    /// <summary>
    /// Builds or edits a display mode bundle from an optional existing bundle, an integer source
    /// and a model display mode.
    /// </summary>
    public class Component_ObjectDisplayMode : Display.ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("fbfb5053-dc87-4b5e-a1bd-26c71b9eda55");
        protected override Bitmap Icon => _icon24x24;
        private static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DisplayModeAttribute");
        public Component_ObjectDisplayMode() : base("Display Mode", "Display Mode", "Object display mode attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DisplayAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// These descriptions hard-code the two source values, 0 and 1, that SolveInstance accepts
        /// below.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplayMode { Name = "Display Mode", NickName = "Dm", Description = "Object Display Mode", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Source", NickName = "S", Description = $"Display Mode Source:\r\n0) By View\r\n1) By Object", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelDisplayMode { Name = "Mode", NickName = "M", Description = "Mode", Optional = true }, ParamRelevance.Primary),
        };

        protected override ParamDefinition[] Outputs => outputs;
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplayMode{ Name = "Display Mode", NickName = "Dm", Description = "Object Display Mode" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer{ Name = "Source", NickName = "S", Description = $"Display Mode Source:\r\n0) By View\r\n1) By Object" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelDisplayMode{ Name = "Mode", NickName = "M", Description = "Mode"}, ParamRelevance.Primary)
        };

        /// <summary>
        /// Follows the same read, merge, validate and write sequence as the display colour
        /// component, but the source is a plain integer.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int p = 0;
            if (!TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDisplayMode iDisplayMode)) return;
            // The source stays a raw int here and is range-checked only after merging with the
            // incoming bundle.
            TryGetData(DA, inputs[p++].Param.Name, out int? source);
            TryGetData(DA, inputs[p++].Param.Name, out GH_ModelDisplayMode value);

            GH_ObjectDisplayMode.Attributes attributes = iDisplayMode?.ToAttributes() ?? new GH_ObjectDisplayMode.Attributes();
            if (source.HasValue) attributes.Source = source.Value;
            // The mode is a reference value, so a missing input shows up as null rather than as an
            // empty nullable.
            if (value != null) attributes.Value = value;

            // Only 0 and 1 pass. For example, a source of 2, from the input or from the incoming
            // bundle, reports an error and leaves every output unset.
            if (!(0 <= attributes.Source && attributes.Source <= 1))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{attributes.Source}' is not a valid display mode source value");
                return;
            }

            int q = 0;
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Source);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Value);
        }
    }

    /// <summary>
    /// Builds or edits a drafting bundle: print colour, print width, linetype, linetype scale and
    /// draw order.
    /// </summary>
    public class Component_ObjectDraftingAttributes : Display.ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        public override Guid ComponentGuid => new Guid("3ec83758-5dcf-4f26-9400-f8232f471b88");
        protected override Bitmap Icon => _icon24x24;
        private static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DraftingAttribute");
        public Component_ObjectDraftingAttributes() : base("Drafting Attributes", "Drafting", "Object drafting attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// The first entry uses ParamRelevance.Binding, while the field inputs use Primary. The
        /// counter in SolveInstance depends on this six-entry order.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDrafting { Name = "Drafting", NickName = "Dr", Description = "Object Drafting Attributes", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectDraftingColor { Name = "Print Colour", NickName = "Pc", Description = "Object Print Colour", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ObjectDraftingLineWeight { Name = "Print Width", NickName = "Pw", Description = "Object Print Width", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ObjectDraftingLinetype { Name = "Linetype", NickName = "L", Description = "Object Linetype", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Linetype Scale", NickName = "S", Description = "Object Linetype Scale", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Draw Order", NickName = "Do", Description = "Object Draw order", Optional = true }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Outputs => outputs;
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDrafting { Name = "Drafting", NickName = "Dr", Description = "Object Drafting Attributes" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectDraftingColor { Name = "Print Colour", NickName = "Pc", Description = "Object Print Colour" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ObjectDraftingLineWeight { Name = "Print Width", NickName = "Pw", Description = "Object Print Width" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ObjectDraftingLinetype { Name = "Linetype", NickName = "L", Description = "Object Linetype" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number { Name = "Linetype Scale", NickName = "S", Description = "Object Linetype Scale" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name = "Draw Order", NickName = "Do", Description = "Object Draw order" }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Unlike the other two components, this one runs no validation after merging, so every
        /// combination of supplied fields is written out.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int p = 0;
            // As in the other components, failing to read the incoming bundle ends the solve
            // before anything is output.
            if (!TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDrafting iDrafting)) return;
            TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDraftingColor color);
            TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDraftingLineWeight lineWeight);
            TryGetData(DA, inputs[p++].Param.Name, out GH_ObjectDraftingLinetype linetype);
            TryGetData(DA, inputs[p++].Param.Name, out double? lineScale);
            TryGetData(DA, inputs[p++].Param.Name, out int? order);

            // A null or absent incoming bundle falls back to a fresh Attributes instance, so any
            // subset of the five field inputs can build a new bundle.
            GH_ObjectDrafting.Attributes attributes = iDrafting?.ToAttributes() ?? new GH_ObjectDrafting.Attributes();
            if (color != null) attributes.Color = color;
            if (lineWeight != null) attributes.LineWeight = lineWeight;
            if (linetype != null) attributes.Linetype = linetype;
            // The scale and draw order are assigned as nullables, only when a value was supplied,
            // so an unset input keeps whatever the incoming bundle held.
            if (lineScale.HasValue) attributes.LineScale = lineScale;
            if (order.HasValue) attributes.Order = order;

            int q = 0;
            // The merged bundle goes out first, followed by its five fields in the same order as
            // the outputs array.
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Color);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.LineWeight);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Linetype);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.LineScale);
            TrySetData(DA, outputs[q++].Param.Name, () => attributes.Order);
        }
    }
}
