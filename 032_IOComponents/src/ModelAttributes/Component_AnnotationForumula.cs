/*
 * Produces one text field expression from a selectable formula preset, and the component's inputs
 * are taken from that preset's parameters. The chosen preset key is stored under "FormulaID", read
 * back before each solve and when the context menu opens, and shown as the component message.
 * Picking a preset in the menu replaces the whole input list with twins of the new preset's
 * parameters and solves again. The solve itself is handed to the FormulaPreset instance, and users
 * cannot add or remove inputs by hand.
 */
using System;
using System.Linq;
using System.Drawing;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

using DWGHost.Extensions;
using Grasshopper.Rhinoceros.Params;
using System.Windows.Forms;

namespace IOComponents.ModelAttributes
{
    public class Component_AnnotationForumula : GH_Component, IGH_VariableParameterComponent
    {
        #region Props
        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid => new Guid("{c7daf500-3ffd-43e9-9562-1f2b4e2596cf}");
        protected override Bitmap Icon { get { return UIUtility.LoadSVG("AnnotationTextFunction"); } }
        #endregion

        /// <summary>
        /// Initialized in its declaration, which C# runs before the base constructor, so it already
        /// exists when the Grasshopper base constructor asks for input parameters. At that point
        /// CurrentKey is still the key a new FormulaPreset starts with, not a stored one.
        /// </summary>
        FormulaPreset formula = new FormulaPreset();

        public Component_AnnotationForumula() : base(
            "Text Field Expression",
            "Field Expression",
            "Build a field expression which can be used as a text field on annotations or as a user text value.",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.ContentSubcategory
        )
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            foreach (var p in formula.GetInputParams())
                pManager.AddParameter(FormulaPreset.CreateTwin(p));
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("Field Expression", "Fe", "The formatted text field expression", GH_ParamAccess.item);
        }

        protected override void BeforeSolveInstance()
        {
            base.BeforeSolveInstance();
            // Syncs the preset with the stored key before every solve, so a key restored with the
            // document takes effect. The second argument is the fallback when nothing is stored.
            formula.CurrentKey = GetValue("FormulaID", formula.CurrentKey);
            Message = formula.CurrentKey;
        }

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);
            Menu_AppendSeparator(menu);
            // Read again here so that the check mark lands on the stored key.
            formula.CurrentKey = GetValue("FormulaID", formula.CurrentKey);
            foreach(var k in FormulaPreset.AllPresetKeys)
                Menu_AppendItem(menu, k, Menu_UpdateInputs, enabled: true, @checked: formula.IsKeySelected(k));
        }

        private void Menu_UpdateInputs(object sender, EventArgs e)
        {
            // Recorded before anything changes, so undo brings back the previous key and inputs.
            RecordUndoEvent("Set formula preset");

            var menuItem = sender as ToolStripMenuItem;
            formula.CurrentKey = menuItem.Text;
            SetValue("FormulaID", formula.CurrentKey);

            // Reverse buffers the whole input list first, so unregistering parameters inside the
            // loop does not disturb the enumeration.
            foreach (var p in Params.Input.Cast<IGH_Param>().Reverse())
                Params.UnregisterInputParameter(p);

            foreach(var p in formula.GetInputParams())
            {
                var twin = FormulaPreset.CreateTwin(p);
                Params.RegisterInputParam(twin);
            }

            // The new inputs only get their unit value lists from VariableParameterMaintenance, so
            // it has to run after the inputs are replaced.
            Params.OnParametersChanged();
            VariableParameterMaintenance();

            // Redraws the changed layout and schedules a new solution with the new inputs.
            OnDisplayExpired(false);
            ExpireSolution(true);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            formula.SolveInstance(DA, this);
        }

        /// <summary>
        /// Together with the three members below, this refuses every change, so the zoomable
        /// interface offers no way to add or remove inputs and only the preset menu changes them.
        /// </summary>
        public bool CanInsertParameter(GH_ParameterSide side, int index)
        {
            return false;
        }

        public bool CanRemoveParameter(GH_ParameterSide side, int index)
        {
            return false;
        }

        public IGH_Param CreateParameter(GH_ParameterSide side, int index)
        {
            return null;
        }

        public bool DestroyParameter(GH_ParameterSide side, int index)
        {
            return false;
        }

        public void VariableParameterMaintenance()
        {
            // Each input whose exact type is Param_ModelUnitSystem gets a new list of 22 unit
            // systems, each paired with its display name; subclasses do not pass this exact-type
            // check.
            foreach (var p in Params.Input)
                if (p.GetType() == typeof(Param_ModelUnitSystem))
                    (p as Param_ModelUnitSystem).Values = new GH_ModelUnitSystem[]
                    {
                        (UnitSystem.Inches, "Inches"),
                        (UnitSystem.Feet, "Feet"),
                        (UnitSystem.Millimeters, "Millimeters"),
                        (UnitSystem.Centimeters, "Centimeters"),
                        (UnitSystem.Meters, "Meters"),
                        (UnitSystem.Nanometers, "Nanometers"),
                        (UnitSystem.Microns, "Microns"),
                        (UnitSystem.Decimeters, "Decimeters"),
                        (UnitSystem.Kilometers, "Kilometers"),
                        (UnitSystem.Megameters, "Megameters"),
                        (UnitSystem.Gigameters, "Gigameters"),
                        (UnitSystem.Microinches, "Microinches"),
                        (UnitSystem.Mils, "Mils"),
                        (UnitSystem.Yards, "Yards"),
                        (UnitSystem.Miles, "Miles"),
                        (UnitSystem.PrinterPoints, "PrinterPoints"),
                        (UnitSystem.PrinterPicas, "PrinterPicas"),
                        (UnitSystem.NauticalMiles, "NauticalMiles"),
                        (UnitSystem.AstronomicalUnits, "AstronomicalUnits"),
                        (UnitSystem.LightYears, "LightYears"),
                        (UnitSystem.Parsecs, "Parsecs"),
                        (UnitSystem.Angstroms, "Angstroms")
                    };
        }
    }
}
