/*
 * Builds a text field expression from the inputs of a selected TextFieldSolver. Inputs are twins
 * of that solver's Params, and solving is delegated to the solver. The solver is looked up by an
 * ID kept through GetValue/SetValue, with "Object-UserText" as the default. The ID and the Solver
 * field are re-resolved at registration, when the component is added to a document, and whenever
 * the ID changes. Users cannot add or remove inputs; only the context menu swaps the whole input
 * set and then expires the solution.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.UserText
{
    public class Component_TextFieldExpression : GH_Component, IGH_VariableParameterComponent
    {
        /// <summary>
        /// Resolved from TextFieldSolverID; it stays null while no solver matches the ID.
        /// </summary>
        private TextFieldSolver Solver;

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{c7daf500-3ffd-43e9-9562-1f2b4e2596cf}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("AnnotationTextFunction");

        public Component_TextFieldExpression() : base(
                "Text Field Expression",
                "Field Expression",
                "Build a field expression which can be used as a text field on annotations or as a user text value.",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ContentSubcategory)
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // With no solver for the current ID, the component registers no inputs at all.
            if (TextFieldSolver.Solvers.TryGetValue(TextFieldSolverID, out Solver))
            {
                foreach (var param in Solver.Params)
                    pManager.AddParameter(ZuiComponent.CreateTwin(param));
            }
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("Field Expression", "Fe", "The formatted text field expression", GH_ParamAccess.item);
        }

        public override void AddedToDocument(GH_Document document)
        {
            // Resolves the solver again from the stored ID, so Solver matches that ID once the
            // component is placed in a document.
            TextFieldSolver.Solvers.TryGetValue(TextFieldSolverID, out Solver);
            base.AddedToDocument(document);
        }

        private string TextFieldSolverID
        {
            // Stored under its own name with "Object-UserText" as the fallback.
            get => GetValue(nameof(TextFieldSolverID), "Object-UserText");
            set
            {
                // Setting the current ID again leaves the stored value and Solver untouched.
                if (value == TextFieldSolverID)
                    return;

                SetValue(nameof(TextFieldSolverID), value);
                // Solver is updated together with the stored ID so the next solve uses the new
                // solver.
                TextFieldSolver.Solvers.TryGetValue(value, out Solver);
            }
        }

        protected override void BeforeSolveInstance()
        {
            base.BeforeSolveInstance();
            // Shows the solver's category and name under the component, or an empty message when
            // no solver is set.
            Message = Solver is null ? string.Empty : $"{Solver.Category} {Solver.Name}";
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // With no solver, no outputs are set.
            Solver?.Solve(this, DA);
        }

        /// <summary>
        /// These four members block user edits to the parameter lists, so inputs change only
        /// through Menu_SetSolver.
        /// </summary>
        public bool CanInsertParameter(GH_ParameterSide side, int index) => false;
        public bool CanRemoveParameter(GH_ParameterSide side, int index) => false;
        public IGH_Param CreateParameter(GH_ParameterSide side, int index) => null;
        public bool DestroyParameter(GH_ParameterSide side, int index) => false;
        public void VariableParameterMaintenance()
        {
            foreach (var param in Params.Input)
            {
                // The exact type check skips subclasses of Param_ModelUnitSystem.
                if (param.GetType() != typeof(Param_ModelUnitSystem))
                    continue;
                var unitParam = param as Param_ModelUnitSystem;
                // Limits the unit choices to the units listed below.
                unitParam.Values = new ModelUnitSystem[]
                {
                    new ModelUnitSystem.Value(UnitSystem.Inches),
                    new ModelUnitSystem.Value(UnitSystem.Feet),
                    new ModelUnitSystem.Value(UnitSystem.Millimeters),
                    new ModelUnitSystem.Value(UnitSystem.Centimeters),
                    new ModelUnitSystem.Value(UnitSystem.Meters),
                    new ModelUnitSystem.Value(UnitSystem.Nanometers),
                    new ModelUnitSystem.Value(UnitSystem.Microns),
                    new ModelUnitSystem.Value(UnitSystem.Decimeters),
                    new ModelUnitSystem.Value(UnitSystem.Kilometers),
                    new ModelUnitSystem.Value(UnitSystem.Megameters),
                    new ModelUnitSystem.Value(UnitSystem.Gigameters),
                    new ModelUnitSystem.Value(UnitSystem.Microinches),
                    new ModelUnitSystem.Value(UnitSystem.Mils),
                    new ModelUnitSystem.Value(UnitSystem.Yards),
                    new ModelUnitSystem.Value(UnitSystem.Miles),
                    new ModelUnitSystem.Value(UnitSystem.PrinterPoints),
                    new ModelUnitSystem.Value(UnitSystem.PrinterPicas),
                    new ModelUnitSystem.Value(UnitSystem.NauticalMiles),
                    new ModelUnitSystem.Value(UnitSystem.AstronomicalUnits),
                    new ModelUnitSystem.Value(UnitSystem.LightYears),
                    new ModelUnitSystem.Value(UnitSystem.Parsecs),
                    new ModelUnitSystem.Value(UnitSystem.Angstroms)
                };
            }
        }

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);

            Menu_AppendSeparator(menu);

            var current_solver = TextFieldSolverID;
            // Builds one submenu per solver category, with one item per solver. The current
            // solver's item is checked, and each item's Tag holds its solver for Menu_SetSolver.
            foreach (var group in TextFieldSolver.Solvers.Values.GroupBy(x => x.Category))
            {
                var root_item      = Menu_AppendItem(menu, group.Key);
                foreach (var variant in group)
                {
                    var isCurrent = variant.Id == current_solver;
                    Menu_AppendItem(root_item.DropDown, variant.Name, Menu_SetSolver, enabled: true, @checked: isCurrent).Tag = variant;
                }
            }
        }

        private void Menu_SetSolver(object sender, EventArgs e)
        {
            // Recorded before any change, so undo restores the previous solver's inputs.
            RecordUndoEvent("Set text field formula");
            var menu_item = sender as ToolStripMenuItem;

            // Reverse buffers the input list before the loop starts, so unregistering parameters
            // does not disturb the enumeration.
            foreach (var old_param in Params.Input.Cast<IGH_Param>().Reverse())
                Params.UnregisterInputParameter(old_param);

            // We know for sure this cast will succeed since all menu
            // items' tags are set to TextFieldSolver instances
            var new_solver = menu_item.Tag as TextFieldSolver;
            // If the tag is not a solver, the component is left with no inputs and its ID
            // unchanged.
            if (new_solver is not null)
            {
                // The ID is set before the new twins are registered, which also moves Solver to
                // the new solver.
                TextFieldSolverID = new_solver.Id;
                foreach (var param in new_solver.Params)
                    Params.RegisterInputParam(ZuiComponent.CreateTwin(param));
            }

            // Notifies listeners of the new inputs, refreshes unit choices on the new unit
            // parameters, redraws, and recomputes.
            Params.OnParametersChanged();
            VariableParameterMaintenance();
            OnDisplayExpired(false);
            ExpireSolution(true);
        }
    }
}
