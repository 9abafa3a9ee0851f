/*
 * Builds or edits a Rhino model object from an optional existing object or geometry, plus optional
 * name, layer, visibility, display, drafting and render attributes. SolveInstance reads each input
 * by position and copies the incoming object's attributes. Each supplied input overrides its
 * field, and the object is rebuilt from those attributes. The result is then split back into one
 * output per attribute. The whole solve after reading runs inside a try block, so failures surface
 * as error messages on the component.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Render;

using IOComponents.ModelAttributes;

using Rhino;
using Rhino.DocObjects;

using Param_ModelObject = Grasshopper.Rhinoceros.Model.Params.Param_ModelObject;
using Param_ModelLayer = Grasshopper.Rhinoceros.Model.Params.Param_ModelLayer;
using Param_ObjectVisibility = Grasshopper.Rhinoceros.Display.Params.Param_ObjectVisibility;
using Param_ObjectDisplay = Grasshopper.Rhinoceros.Display.Params.Param_ObjectDisplay;
using Param_ObjectDrafting = Grasshopper.Rhinoceros.Drafting.Params.Param_ObjectDrafting;
using Param_ObjectRender = Grasshopper.Rhinoceros.Render.Params.Param_ObjectRender;

using GH_ModelObject = Grasshopper.Rhinoceros.Model.GH_ModelObject;

namespace IOComponents.ModelAttributes
{
    public class Component_ModelObject : ZuiComponent
    {
        #region static

        /// <summary>
        /// Read by position with a running index, so this order must match the TryGetData calls in
        /// SolveInstance. Object is the binding parameter and Geometry starts hidden.
        /// </summary>
        static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelObject() { Name = "Object", NickName = "O", Description = "Model Object", Optional = true }, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_Geometry() { Name = "Geometry", NickName = "G", Description = "Geometry", Optional = true, Hidden = true }),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name", Optional = true }),
            new ParamDefinition(new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Layer", Optional = true }),
            new ParamDefinition(new Param_ObjectVisibility() { Name = "Visibility", NickName = "V", Description = "Visibility", Optional = true }),
            new ParamDefinition(new Param_ObjectDisplay() { Name = "Display", NickName = "Ds", Description = "Display Attributes", Optional = true }),
            new ParamDefinition(new Param_ObjectDrafting() { Name = "Drafting", NickName = "Dr", Description = "Drafting Attributes", Optional = true }),
            new ParamDefinition(new Param_ObjectRender() { Name = "Render", NickName = "R", Description = "Render Attributes", Optional = true })
        };

        /// <summary>
        /// Written by position in the order of the TrySetData calls.
        /// </summary>
        static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelObject() { Name = "Object", NickName = "O", Description = "Model Object" }, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_Geometry() { Name = "Geometry", NickName = "G", Description = "Geometry", Hidden = true }),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name" }),
            new ParamDefinition(new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Layer" }),
            new ParamDefinition(new Param_ObjectVisibility() { Name = "Visibility", NickName = "V", Description = "Visibility" }),
            new ParamDefinition(new Param_ObjectDisplay() { Name = "Display", NickName = "Ds", Description = "Display Attributes" }),
            new ParamDefinition(new Param_ObjectDrafting() { Name = "Drafting", NickName = "Dr", Description = "Drafting Attributes" }),
            new ParamDefinition(new Param_ObjectRender() { Name = "Render", NickName = "R", Description = "Render Attributes" })
        };

        #endregion

        public override GH_Exposure Exposure => GH_Exposure.primary;
        public override Guid ComponentGuid => new Guid("{d7071c97-bc7f-4966-beba-b7110064eebf}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("GeometryAttribute");
        public Component_ModelObject() : base("Model Object", "Object", "Model Object", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Prepare
            int _i = 0;

            // Inputs
            if (!TryGetData(DA, inputs[_i++].Param.Name, out GH_ModelObject? _object)) return;
            // Only Object and Geometry abort the solve on a failed read; the remaining attribute
            // inputs are optional overrides, and their read results are ignored.
            if (!TryGetData(DA, inputs[_i++].Param.Name, out IGH_GeometricGoo? _geometry)) return;
            TryGetData(DA, inputs[_i++].Param.Name, out string? _name);
            TryGetData(DA, inputs[_i++].Param.Name, out GH_ModelLayer? _layer);
            TryGetData(DA, inputs[_i++].Param.Name, out GH_ObjectVisibility? _visibility);
            TryGetData(DA, inputs[_i++].Param.Name, out GH_ObjectDisplay? _display);
            TryGetData(DA, inputs[_i++].Param.Name, out GH_ObjectDrafting? _drafting);
            TryGetData(DA, inputs[_i++].Param.Name, out GH_ObjectRender? _render);

            // Any exception from validating, building the object or setting outputs becomes an
            // error message on the component instead of propagating.
            try
            {
                // Either an existing object or raw geometry is enough to describe a model object.
                // When neither is present, the Object output is set to null, while the other
                // outputs still read from whatever was built.
                bool valid = _object is object || _geometry is object;

                // Edit
                if (Params.Input.Count > 1)
                {
                    if (!valid)
                    {
                        // The warning appears only once something is wired into any input, so an
                        // untouched component shows no message.
                        if (Params.Input.Sum(x => x.SourceCount) > 0)
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter 'Object' failed to collect data.");
                    }
                    // The validity check is skipped for empty or whitespace names, yet such a name
                    // is still assigned below, because that assignment only tests for null.
                    if (!string.IsNullOrWhiteSpace(_name) && !ModelComponent.IsValidComponentName(_name!))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{_name}' is not a valid object name.");
                        return;
                    }

                    // Copying the incoming object's attributes first keeps every field that is not
                    // overridden; without an incoming object the fields start from a fresh
                    // attributes object.
                    var attributes = _object?.ToAttributes() ?? new GH_ModelObject.Attributes();

                    // Each supplied input replaces only its own field. For example, wiring just
                    // Layer moves the object to that layer and leaves the name, geometry and other
                    // attributes as they came in.
                    if (_name is object)
                        attributes.Name = _name;
                    if (_geometry is object)
                        attributes.Geometry = _geometry;
                    if (_layer is object)
                        attributes.Layer = _layer;
                    if (_visibility is object)
                        attributes.Visibility = _visibility;
                    if (_display is object)
                        attributes.Display = _display;
                    if (_drafting is object)
                        attributes.Drafting = _drafting;
                    if (_render is object)
                        attributes.Render = _render;

                    // The as-cast yields null if ToGoo returns anything other than a
                    // GH_ModelObject, and the null-conditional outputs below then emit null.
                    _object = attributes.ToGoo() as GH_ModelObject;
                }

                // Outputs
                _i = 0;
                TrySetData(DA, outputs[_i++].Param.Name, () => valid ? _object : null);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Geometry);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Name);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Layer);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Visibility);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Display);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Drafting);
                TrySetData(DA, outputs[_i++].Param.Name, () => _object?.Render);
            }
            catch (Exception e)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
            }
        }
    }
}
