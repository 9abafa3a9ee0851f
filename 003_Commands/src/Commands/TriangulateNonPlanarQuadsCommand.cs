/*
 * Lets the user pick one mesh, choose whether its non-planar quads are judged by distance, angle
 * or both, and choose how each quad is split into triangles. The command reads its persisted
 * settings and passes them, with the picked object, to a TriangulateNonPlanarQuadsViewModel. It
 * then runs either a command-line or a dialog session, depending on the run mode. The Eto panel
 * binds its edit boxes and drop-down to that view model through its DataContext, and its radio
 * buttons write the selection method back to it. Settings are stored and the document is changed
 * only after a session returns Success.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System;
using Eto.Drawing;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino.UI.Controls;
using Rhino.UI;
using Rhino;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;

namespace Commands.Commands
{
    class TriangulateNonPlanarQuadsDlg : Panel
    {
        readonly RadioButton m_distance_radio;
        readonly NumericUpDownWithUnitParsing m_distance_edit;

        readonly RadioButton m_angle_radio;
        readonly NumericUpDownWithUnitParsing m_angle_edit;

        readonly RadioButton m_both_radio;

        /// <summary>
        /// startingIncrement seeds the shared increment control. startingSelectionMethod 0, 1 or 2
        /// checks the distance, angle or both radio; any other value leaves all three unchecked.
        /// </summary>
        public TriangulateNonPlanarQuadsDlg(double startingIncrement, int startingSelectionMethod)
        {
            m_distance_radio = new RadioButton{ Text = Localization.LocalizeString("Distance", 460) };
            m_distance_radio.CheckedChanged += (sender, e) =>
            {
                this.SelectionCriteriaChanged();
            };

            // One increment control sets the step of both the distance and the angle edits. Its
            // own value is not bound to the view model.
            var increment_edit = new NumericUpDownByOrderOfMagnitude();

            increment_edit.SetBaseValue(startingIncrement);


            m_distance_edit = new NumericUpDownWithUnitParsing(true);
            // Binds the edit's Value to the view model's Distance, so the binding only takes
            // effect once a TriangulateNonPlanarQuadsViewModel is the DataContext.
            m_distance_edit.BindDataContext((NumericUpDownWithUnitParsing c) => c.Value, (TriangulateNonPlanarQuadsViewModel m) => m.Distance);

            m_distance_edit.MaximumDecimalPlaces = 10;
            // MinValue 0 keeps a negative tolerance out of the edit.
            m_distance_edit.MinValue = 0;

            m_distance_edit.Increment = increment_edit.Value;

            // Keeps the distance step in step with later changes to the increment control.
            increment_edit.ValueChanged += (sender, args) =>
            {
                m_distance_edit.Increment = increment_edit.Value;
            };



            // Passing the distance radio as the controller puts both buttons in one group, so
            // checking one unchecks the other.
            m_angle_radio = new RadioButton(m_distance_radio) { Text = Localization.LocalizeString("Angle", 461) };

            m_angle_radio.CheckedChanged += (sender, e) =>
            {
                this.SelectionCriteriaChanged();
            };

            m_angle_edit = new NumericUpDownWithUnitParsing(true);
            m_angle_edit.BindDataContext((NumericUpDownWithUnitParsing c) => c.Value, (TriangulateNonPlanarQuadsViewModel m) => m.AngleInDegrees);

            m_angle_edit.MaximumDecimalPlaces = 10;
            m_angle_edit.MinValue = 0;

            m_angle_edit.Increment = increment_edit.Value;

            increment_edit.ValueChanged += (sender, args) =>
            {
                m_angle_edit.Increment = increment_edit.Value;
            };



            // Joins the same group through the angle radio, so all three buttons are mutually
            // exclusive.
            m_both_radio = new RadioButton(m_angle_radio) { Text = Localization.LocalizeString("Both", 462) };

            m_both_radio.CheckedChanged += (sender, e) =>
            {
                this.SelectionCriteriaChanged();
            };

            // Runs after the handlers are attached, so checking a radio here calls
            // SelectionCriteriaChanged. If the DataContext is still unset at that point, the call
            // changes nothing.
            switch (startingSelectionMethod)
            {
                case 0:
                    m_distance_radio.Checked = true;
                    break;
                case 1:
                    m_angle_radio.Checked = true;
                    break;
                case 2:
                    m_both_radio.Checked = true;
                    break;
            }

            var select_button = new Button { Text = Localization.LocalizeString("Select quad", 150) };

            select_button.Click += (sender, e) => this.SelectQuad();

            var splitMethodDropDown = new DropDown();

            // The item order defines the SplitMethod index bound below: 0 is shortest diagonal, 2
            // is minimum area and 5 is maximum angle.
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Shortest diagonal", 466));
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Longest diagonal", 467));
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Minimum area", 468));
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Maximum area", 469));
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Minimum angle", 470));
            splitMethodDropDown.Items.Add(Localization.LocalizeString("Maximum angle", 471));

            splitMethodDropDown.SelectedIndexBinding.BindDataContext((TriangulateNonPlanarQuadsViewModel m) => m.SplitMethod);

            var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Standard);

            var criteria_groupbox_layout = new TableLayout
            {
                Spacing = spacing,
                Rows =
                {
                    new TableRow(m_distance_radio, new TableCell(m_distance_edit, true)),
                    new TableRow(m_angle_radio,    m_angle_edit),
                    new TableRow(m_both_radio,     new TableCell()),
                    new TableRow(new Label{ Text = Localization.LocalizeString("Increment", 154), VerticalAlignment = VerticalAlignment.Center}, increment_edit),
                    new TableRow(new TableCell(), new TableLayout
                    {
                        Rows =
                        {
                            new TableRow(null, select_button)
                        }
                    }),
                    new TableRow(new Panel { Height = spacing.Height }, new TableCell()),
                    new TableRow(new Label{ Text = Localization.LocalizeString("Split method", 285), VerticalAlignment = VerticalAlignment.Center}, splitMethodDropDown)
                }
            };


            Content = new StackLayout
            {
                Spacing = spacing.Height,
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                Items =
                {
                    new Label{ Text = Localization.LocalizeString("Triangulate quad if out of plane by", 301) },
                    criteria_groupbox_layout
                }
            };
        }

        /// <summary>
        /// Chooses the value to read from a picked face by the distance edit's enabled state. Under
        /// "Both", both edits are enabled, so it passes 0, the same as under "Distance"; only
        /// "Angle" passes 1.
        /// </summary>
        private void SelectQuad()
        {
            (this.DataContext as TriangulateNonPlanarQuadsViewModel)?.SetValueByFace(m_distance_edit.Enabled ? 0 : 1);
        }

        /// <summary>
        /// Enables the edit or edits that match the checked radio and stores 0, 1 or 2 as the view
        /// model's SelectionMethod. Without a view model as DataContext, it leaves the edits as
        /// they are.
        /// </summary>
        public void SelectionCriteriaChanged()
        {
            var vm = this.DataContext as TriangulateNonPlanarQuadsViewModel;

            if (vm != null)
            {
                if (m_distance_radio.Checked)
                {
                    m_angle_edit.Enabled    = false;
                    m_distance_edit.Enabled = true;
                    vm.SelectionMethod      = 0;
                }
                else if (m_angle_radio.Checked)
                {
                    m_angle_edit.Enabled    = true;
                    m_distance_edit.Enabled = false;
                    vm.SelectionMethod      = 1;
                }
                else if (m_both_radio.Checked)
                {
                    m_angle_edit.Enabled    = true;
                    m_distance_edit.Enabled = true;
                    vm.SelectionMethod      = 2;
                }
            }
        }
    }

    public class TriangulateNonPlanarQuadsCommand : Command
	{
        /// <summary>
        /// Each of the four properties below is saved in the command's Settings under its own
        /// property name, and each defaults to 0 when nothing is stored.
        /// </summary>
        public override string EnglishName => LOC.COMMANDNAME("TriangulateNonPlanarQuads");

        public double AngleInDegrees
        {
            get { return Settings.GetDouble(nameof(AngleInDegrees), 0); }
            set { Settings.SetDouble(nameof(AngleInDegrees), value); }
        }

        public double Distance
        {
            get { return Settings.GetDouble(nameof(Distance), 0); }
            set { Settings.SetDouble(nameof(Distance), value); }
        }

        public int SelectionMethod
        {
            get { return Settings.GetInteger(nameof(SelectionMethod), 0); }
            set { Settings.SetInteger(nameof(SelectionMethod), value); }
        }

        public int SplitMethod
        {
            get { return Settings.GetInteger(nameof(SplitMethod), 0); }
            set { Settings.SetInteger(nameof(SplitMethod), value); }
        }

        /// <summary>
        /// Picks a mesh, runs the view model session, and only on Success saves the settings and
        /// applies the change to the document.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            GetObject go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 244));
            go.GeometryFilter = ObjectType.Mesh;

            var res = go.Get();

            // Only the first picked object is used. An object without a mesh ends the command with
            // Failure, while an escape or an empty pick returns Cancel.
            if (res == GetResult.Object && go.Objects().Length > 0)
            {
                if (go.Object(0) == null)
                {
                    return Result.Failure;
                }

                var mesh = go.Object(0).Mesh();

                if (mesh == null)
                {
                    return Result.Failure;
                }

                // Clears the selection made by the pick before the session starts.
                doc.Objects.UnselectAll();
                doc.Views.Redraw();
            }
            else
            {
                return Result.Cancel;
            }


            // Hands the session the picked object reference together with the four stored settings
            // as starting values.
            TriangulateNonPlanarQuadsViewModel view_model = new TriangulateNonPlanarQuadsViewModel(doc, go.Object(0), AngleInDegrees, Distance, SelectionMethod, SplitMethod);

            view_model.UpdateView();

            // A scripted run uses command-line prompts; any other run mode opens the dialog.
            Result result = (mode == RunMode.Scripted)
                          ? view_model.CommandLine()
                          : view_model.Dialog();

            // A cancelled or failed session returns here, so the stored settings and the document
            // keep their earlier state.
            if (result != Result.Success)
            {
                return result;
            }

            // Stores the values chosen in the session so the next run starts from them.
            AngleInDegrees  = view_model.AngleInDegrees;
            Distance        = view_model.Distance;
            SelectionMethod = view_model.SelectionMethod;
            SplitMethod     = view_model.SplitMethod;

            // Applies the triangulation to the document only after the settings have been saved.
            view_model.UpdateDoc();
            
            return result;
        }
    }
}
