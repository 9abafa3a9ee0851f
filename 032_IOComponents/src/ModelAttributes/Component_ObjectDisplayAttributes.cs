/*
 * Builds or edits a set of object display attributes, namely colour, display mode and isocurve
 * density, and outputs both the combined attributes and each field separately. The incoming
 * attributes are copied and any supplied field overrides the copy. Unlike a check on how many
 * inputs are present, it always builds the attributes, so an unwired component still outputs a
 * default display attributes value.
 */
using System;

using Grasshopper.Kernel;
using Rhino.DocObjects;

using GH_ObjectDisplayMode = Grasshopper.Rhinoceros.Display.GH_ObjectDisplayMode;
using Param_ObjectDisplay = Grasshopper.Rhinoceros.Display.Params.Param_ObjectDisplay;
using Param_ObjectDisplayColor = Grasshopper.Rhinoceros.Display.Params.Param_ObjectDisplayColor;
using Param_ObjectDisplayMode = Grasshopper.Rhinoceros.Display.Params.Param_ObjectDisplayMode;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display;

namespace IOComponents.ModelAttributes
{
    public class Component_ObjectDisplayAttributes : ZuiComponent
    {
        #region static

        /// <summary>
        /// Loaded once when the class is first used and shared by every instance, rather than
        /// reloaded on each Icon request.
        /// </summary>
        private static readonly System.Drawing.Bitmap _icon24x24 = UIUtility.LoadSVG("DisplayAttribute");

        /// <summary>
        /// Read by position with a running index, so this order must match the TryGetData calls in
        /// SolveInstance; Display is the binding parameter.
        /// </summary>
        static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplay() { Name = "Display", NickName = "Ds", Description = "Object Display Attributes", Optional = true }, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectDisplayColor() { Name = "Display Colour", NickName = "Dc", Description = "Object Display Colour", Optional = true }),
            new ParamDefinition(new Param_ObjectDisplayMode() { Name = "Display Mode", NickName = "Dm", Description = "Object Display Mode", Optional = true }),
            new ParamDefinition(new Param_Integer() { Name = "Isocurve Density", NickName = "Id", Description = "Isocurve Density. A negative value will disable the isocurve display.", Optional = true }),
        };

        /// <summary>
        /// Written back by position, in the order of the TrySetData calls below.
        /// </summary>
        static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDisplay() { Name = "Display", NickName = "Ds", Description = "Object Display Attributes"}, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_ObjectDisplayColor() { Name = "Display Colour", NickName = "Dc", Description = "Object Display Colour" }),
            new ParamDefinition(new Param_ObjectDisplayMode() { Name = "Display Mode", NickName = "Dm", Description = "Object Display Mode" }),
            new ParamDefinition(new Param_Integer() { Name = "Isocurve Density", NickName = "Id", Description = "Isocurve Density. A negative value will disable the isocurve display.", Optional = true }),
        };

        #endregion

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{e843424b-2b2e-4a3f-8528-18e3c188a474}");
        protected override System.Drawing.Bitmap Icon => _icon24x24;
        public Component_ObjectDisplayAttributes() : base("Display Attributes", "Display", "Object display attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DisplayAttributes) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var _index = 0;

            // Input
            if (!TryGetData<GH_ObjectDisplay>(DA, inputs[_index++].Param.Name, out var _objectDisplay)) return;
            TryGetData<GH_ObjectDisplayColor>(DA, inputs[_index++].Param.Name, out var _objectDisplayColor);
            TryGetData<GH_ObjectDisplayMode>(DA, inputs[_index++].Param.Name, out var _objectDisplayMode);
            // Reading into an int? lets a missing density stay null and be told apart from an
            // explicit 0, so only a supplied value overrides the incoming one.
            TryGetData<int>(DA, inputs[_index++].Param.Name, out int? _isocurveDensity);

            // Process
            var attributes = _objectDisplay?.ToAttributes() ?? new GH_ObjectDisplay.Attributes();

            // Fields start from the incoming display attributes, or from a fresh set when none is
            // given. For example, wiring only Display Mode keeps the incoming colour and density
            // and replaces just the mode.
            if (_objectDisplayColor is object)
                attributes.Color = _objectDisplayColor;
            if (_objectDisplayMode is object)
                attributes.Mode = _objectDisplayMode;
            if (_isocurveDensity is object)
                attributes.IsocurveDensity = _isocurveDensity;

            // Output
            _index = 0;
            // All outputs read from the same edited attributes, so the split-out fields always
            // agree with the combined Display output.
            TrySetData(DA, outputs[_index++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[_index++].Param.Name, () => attributes.Color);
            TrySetData(DA, outputs[_index++].Param.Name, () => attributes.Mode);
            TrySetData(DA, outputs[_index++].Param.Name, () => attributes.IsocurveDensity);
        }
    }
}
