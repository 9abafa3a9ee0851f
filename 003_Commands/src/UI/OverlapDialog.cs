/*
 * Shows a modal dialog for the Overlap command's settings. ShowDialog reads the starting values
 * from named parameters and fills the controls with them. It shows the dialog over the Rhino main
 * window, then writes back the result code and, on success, the edited values under the same keys.
 * Each "ignore" flag is shown as a "match" checkbox, so the flag and the checkbox always hold
 * opposite values.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using System;
using System.Collections.Generic;

namespace Commands.UI
{
    internal class OverlapDialog : CommandDialog
    {
        private readonly NumericUpDownWithUnitParsing m_tolerance;
        private readonly DropDown m_mode;
        private readonly CheckBox m_delete;
        private readonly DropDown m_locked;
        private readonly CheckBox[] m_match = new CheckBox[6];

        /// <summary>
        /// The result is set to Failure first, so the caller sees Failure unless ShowModal returns
        /// and its result overwrites it. A missing tolerance, mode, delete or locked key falls back
        /// to 0, 0, false or 0.
        /// </summary>
        public static void ShowDialog(object sender, Rhino.Runtime.NamedParametersEventArgs args)
        {
            args.Set("result", (int)Rhino.Commands.Result.Failure);

            if (!args.TryGetDouble("tolerance", out var tolerance)) tolerance = 0;
            if (!args.TryGetInt("mode", out var mode)) mode = 0;
            if (!args.TryGetBool("delete", out var delete)) delete = false;
            if (!args.TryGetInt("locked", out var locked)) locked = 0;


            // The index order here (color, print color, layer, linetype, linetype scale, print
            // weight) must match the label order in the constructor and the m_match getters below.
            var match = new bool[6];
            args.TryGetBool("ignoreColor", out match[0]);
            args.TryGetBool("ignorePrintColor", out match[1]);
            args.TryGetBool("ignoreLayer", out match[2]);
            args.TryGetBool("ignoreLinetype", out match[3]);
            args.TryGetBool("ignoreLinetypeScale", out match[4]);
            args.TryGetBool("ignorePrintWeight", out match[5]);

            var dlg = new OverlapDialog(tolerance, mode, delete, locked, match);
            var rc = dlg.ShowModal(RhinoEtoApp.MainWindow);
            args.Set("result", (int)rc);
            // Values are written back only on Success, so a cancelled dialog leaves the caller's
            // input parameters as they were.
            if (rc == Rhino.Commands.Result.Success)
            {
                args.Set("tolerance", dlg.Tolerance);
                args.Set("mode", dlg.Mode);
                args.Set("delete", dlg.DeleteOverlaps);
                args.Set("locked", dlg.Locked);
                args.Set("ignoreColor", dlg.IgnoreColor);
                args.Set("ignorePrintColor", dlg.IgnorePrintColor);
                args.Set("ignoreLayer", dlg.IgnoreLayer);
                args.Set("ignoreLinetype", dlg.IgnoreLinetype);
                args.Set("ignoreLinetypeScale", dlg.IgnoreLinetypeScale);
                args.Set("ignorePrintWeight", dlg.IgnorePrintWeight);
            }
        }

        /// <summary>
        /// These properties read the live controls; Mode and Locked are dropdown indexes in the
        /// range 0 to 2.
        /// </summary>
        public double Tolerance => m_tolerance.Value;
        public int Mode => m_mode.SelectedIndex;
        public bool DeleteOverlaps => m_delete.Checked.GetValueOrDefault();
        public int Locked => m_locked.SelectedIndex;
        /// <summary>
        /// Each Ignore flag is the negation of its match checkbox: checked means "compare only
        /// matching", so Ignore is false. A null (indeterminate) Checked counts as unchecked, which
        /// gives Ignore = true.
        /// </summary>
        public bool IgnoreColor => !m_match[0].Checked.GetValueOrDefault();
        public bool IgnorePrintColor => !m_match[1].Checked.GetValueOrDefault();
        public bool IgnoreLayer => !m_match[2].Checked.GetValueOrDefault();
        public bool IgnoreLinetype => !m_match[3].Checked.GetValueOrDefault();
        public bool IgnoreLinetypeScale => !m_match[4].Checked.GetValueOrDefault();
        public bool IgnorePrintWeight => !m_match[5].Checked.GetValueOrDefault();

        /// <summary>
        /// The ignore array must have at least six entries, in the same order used by ShowDialog.
        /// </summary>
        private OverlapDialog(double tolerance, int mode, bool delete, int locked, bool[] ignore)
        {
            Title = Localization.LocalizeString("Overlap", 4128);
            Resizable = false;
            ShowHelpButton = true;
            HelpButtonClick += (_, __) => RhinoHelp.Show("commands/overlap.htm");

            Label NewLabel(string text) => new Label { Text = text, VerticalAlignment = VerticalAlignment.Center };

            m_tolerance = new NumericUpDownWithUnitParsing(true)
            {
                Width = 140,
                DecimalPlaces = 4,
                Increment = 1.0 / Math.Pow(10, 3),
                MinValue = 0,
                MaxValue = double.MaxValue,
                Value = tolerance,
                WantReturn = true
            };
            m_mode = new DropDown
            {
                Width = 140,
                DataStore = new[] {
                    Localization.LocalizeString("Whole curves", 2095),
                    Localization.LocalizeString("Segments", 4130),
                    Localization.LocalizeString("Partial", 1320)
                },
                SelectedIndex = mode >= 0 && mode <= 2 ? mode : 0
            };
            m_locked = new DropDown
            {
                Width = 140,
                DataStore = new[] {
                    Localization.LocalizeString("Ignore", 4131),
                    Localization.LocalizeString("Participate", 4132),
                    Localization.LocalizeString("Exclusive", 4133)
                },
                SelectedIndex = locked >= 0 && locked <= 2 ? locked : 0
            };
            m_delete = new CheckBox { Text = Localization.LocalizeString("Delete overlaps", 2096), Checked = delete };
            string[] labels = new[] {
                Localization.LocalizeString("Color", 4135),
                Localization.LocalizeString("Print color", 2097),
                Localization.LocalizeString("Layer", 4137),
                Localization.LocalizeString("Linetype", 4138),
                Localization.LocalizeString("Linetype scale", 2214),
                Localization.LocalizeString("Print weight", 2243)
            };
            // Checked is !ignore[i], so a passed ignoreLayer = true shows the Layer box unchecked.
            for (int i = 0; i < 6; i++)
                m_match[i] = new CheckBox { Text = labels[i], Checked = !ignore[i] };

            var spacing = RhinoLayout.Spacing();


            var layout = new TableLayout
            {
                Spacing = spacing,
            };

            layout.Rows.Add(new TableRow(
                NewLabel(Localization.LocalizeString("Overlap distance", 2258)),
                m_tolerance,
                null
                ));
            layout.Rows.Add(new TableRow(
                NewLabel(Localization.LocalizeString("Mode", 2464)),
                m_mode,
                null
                ));
            layout.Rows.Add(new TableRow(
                NewLabel(Localization.LocalizeString("Locked", 2465)),
                m_locked,
                null
                ));

            var matchLayout = new TableLayout
            {
                Spacing = spacing,
            };
            matchLayout.Rows.Add(new TableRow(new TableCell(new Label { Text = Localization.LocalizeString("Only compare objects with matching", 2466) })));
            foreach (var cb in m_match)
                matchLayout.Rows.Add(new TableRow(cb));

            // The empty-cell row adds a vertical gap before the match group, and the trailing null
            // row takes up any leftover height.
            Content = new TableLayout
            {
                Spacing = spacing,
                Rows =
                {
                    layout,
                    m_delete,
                    new TableRow(new TableCell[] { "" }), // headspace
                    matchLayout,
                    null
                }
            };
        }
    }
}
