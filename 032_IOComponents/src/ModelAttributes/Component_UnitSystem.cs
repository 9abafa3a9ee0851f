using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Rhino;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// GH Component which represents a Unit System
    /// </summary>
    public class Component_UnitSystem : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(
                new Param_ModelUnitSystem
                {
                    Name = "Unit System",
                    NickName = "Us",
                    Description = "A unit system"
                }.SetDefaultValue((ModelUnitSystem)ModelUnitSystem.Value.Meters)
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The unit system name.",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number
                {
                    Name = "Factor",
                    NickName = "F",
                    Description = "Unit factor",
                    Optional = true
                },
                ParamRelevance.Primary
            )
        };

        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(
                new Param_ModelUnitSystem
                {
                    Name = "Unit System",
                    NickName = "Us",
                    Description = "A unit system"
                }
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The unit system name."
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number
                {
                    Name = "Meters",
                    NickName = "M",
                    Description = "Meters per unit"
                },
                ParamRelevance.Primary
            )
        };

        /// Gets the exposure of the gh component for exposure in the gh panel.
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        /// Gets the GUID of the gh component.
        public override Guid ComponentGuid => new Guid("{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}");

        /// Gets the icon for the gh component.
        protected override Bitmap Icon => UIUtility.LoadSVG("UnitsAttribute");

        /// Gets an empty Unit System component.
        public Component_UnitSystem()
            : base("Unit System", "U-System", "Unit System", 
                ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var iInput = 0;
            // A failed read of the unit system stops the solve with no outputs set. The input
            // defaults to meters.
            if (!TryGetData(DA, inputs[iInput++].Param.Name, out ModelUnitSystem unitSystem))
            {
                return;
            }

            TryGetData(DA, inputs[iInput++].Param.Name, out string name);
            TryGetData(DA, inputs[iInput++].Param.Name, out double? factor);
 
            // When no unit system arrives, attributes are built from meters so a name or factor
            // can still be applied.
            var attr = unitSystem is null ? ModelUnitSystem.Value.Meters : (ModelUnitSystem.Value)unitSystem;
            // The name is overwritten whenever a name or a factor is given, so supplying only a
            // factor sets the name to null.
            if (name is null && factor is not null)
            {
                attr = attr.ActiveSpace != Rhino.DocObjects.ActiveSpace.None
                    ? new ModelUnitSystem.Value(attr.ActiveSpace)
                    : new ModelUnitSystem.Value(attr.BaseSystem, null, attr.Factor);
            }
            // A given name replaces the existing one; a given factor multiplies the existing one
            // rather than replacing it, e.g. a factor of 2 on a base factor of 0.5 gives 1.0. A
            // NaN (or zero) factor also unsets the base system, since the scaled factor no longer
            // describes a valid unit.
            attr = new ModelUnitSystem.Value(attr, name, factor);
            unitSystem = new ModelUnitSystem(attr);

            var iOutput = 0;
            TrySetData(DA, outputs[iOutput++].Param.Name, () => unitSystem);
            TrySetData(DA, outputs[iOutput++].Param.Name, () => unitSystem.Name);
            TrySetData(DA, outputs[iOutput++].Param.Name, () => unitSystem.MetersPerUnit);
        }
    }
}
