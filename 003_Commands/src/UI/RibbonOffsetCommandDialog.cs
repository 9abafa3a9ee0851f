/*
 * Builds the Eto dialog for a ribbon offset, around a view model created from the document, input
 * curve, offset side point and direction. Every control is bound through the dialog's DataContext
 * to a property of that view model, so edits reach it without event handlers here. When the dialog
 * is shown it asks the view model for the first offset if none exists. On closing it clears the
 * preview conduit and redraws. The Add slash button hands control to the view model through a pick
 * action.
 */
#pragma warning restore CS0618

using System;
using System.ComponentModel;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI;
using static Rhino.UI.Localization;

namespace Commands.UI;

class RibbonOffsetCommandDialog : CommandDialog
{
    /// <summary>
    /// The same instance is the DataContext, so AddSlash and the bindings act on one shared state.
    /// </summary>
    readonly RibbonOffsetViewModel m_vm;
    public RibbonOffsetCommandDialog(
        RhinoDoc doc,
        Curve inputCurve,
        Point3d offsetSideLocation,
        Vector3d directionVector3D)
    {
        Title = LocalizeString("Ribbon Offset", 2488);

        m_vm = new RibbonOffsetViewModel
        {
            Document = doc,
            InputCurve = inputCurve,
            OffsetSideLocation = offsetSideLocation,
            DirectionVector3D = directionVector3D
        };

        // Must be set before the dialog is shown, since the Shown and Closing handlers read
        // DataContext and return early if it is not this view model.
        DataContext = m_vm;

        Shown += RibbonOffsetCommandDialog_Shown;
        Closing += RibbonOffsetCommandDialog_Closing;

        var label = new Label { Text = LocalizeString("Offset distance", 2490), VerticalAlignment = VerticalAlignment.Center };
        var offsetDistance = new NumericStepper { MinValue = 0, Value = 1, Increment = 1, DecimalPlaces = 2 };
        // AfterDelay with reset true restarts the 0.1 second timer on every change, so holding the
        // stepper pushes a single value once the changes pause.
        offsetDistance.BindDataContext(
            Binding.Property<NumericStepper, double>(s => s.Value).AfterDelay(0.1, true),
            Binding.Property<RibbonOffsetViewModel, double>(m => m.OffsetDistance));

        var offsetBlendRadiusLabel = new Label { Text = LocalizeString("Blend radius", 2498), VerticalAlignment = VerticalAlignment.Center };
        // MinValue 0.01 keeps the blend radius above zero, unlike the offset distance, which may
        // be 0.
        var offsetBlendRadiusInput = new NumericStepper { Value = 1, Increment = 0.1, DecimalPlaces = 2, MinValue = 0.01 };
        offsetBlendRadiusInput.BindDataContext(
            Binding.Property<NumericStepper, double>(s => s.Value).AfterDelay(0.1, true),
            Binding.Property<RibbonOffsetViewModel, double>(m => m.BlendRadius));
        
        var radioButtonDoNot = new RadioButton()
        {
            Text = LocalizeString("Do not change offset curve", 2083)
        };
        radioButtonDoNot.BindDataContext(c => c.Checked,
            (RibbonOffsetViewModel m) => m.DoNotRebuild);

        // Passing radioButtonDoNot as controller puts all three radio buttons in one group, so
        // checking one clears the others, and each sets its own boolean on the view model.
        var radioButtonRebuild = new RadioButton(radioButtonDoNot)
        {
            Text = LocalizeString("Rebuild offset curve with", 2084)
        };
        radioButtonRebuild.BindDataContext(c => c.Checked,
            (RibbonOffsetViewModel m) => m.RebuildCurve);

        // Whole numbers from 5 upward; enabled only while the rebuild option is checked.
        var controlPointCount = new NumericStepper
        {
            MinValue = 5, DecimalPlaces = 0, Increment = 1, Value = 5
        };
        controlPointCount.BindDataContext(c => c.Enabled, (RibbonOffsetViewModel m) => m.RebuildCurve);
        controlPointCount.BindDataContext(
            Binding.Property<NumericStepper, double>(c => c.Value).AfterDelay(0.1, true),
            Binding.Property<RibbonOffsetViewModel, double>(m => m.ControlPointCount));

        var radioButtonRefit = new RadioButton(radioButtonDoNot)
        {
            Text = LocalizeString("Refit offset curve within", 2085)
        };
        radioButtonRefit.BindDataContext(c => c.Checked,
            (RibbonOffsetViewModel m) => m.RefitCurve);

        var refitValue = new NumericStepper { MinValue = 0, Increment = 0.1, DecimalPlaces = 2, Value = 0.01 };
        refitValue.BindDataContext(
            Binding.Property<NumericStepper, double>(s => s.Value).AfterDelay(0.1, true),
            Binding.Property<RibbonOffsetViewModel, double>(m => m.RefitValue));
        // Enabled only while the refit option is checked, like the control point count.
        refitValue.BindDataContext(c => c.Enabled, (RibbonOffsetViewModel m) => m.RefitCurve);

        // The view model receives the selected index, so the item order fixes the meaning: 0 None,
        // 1 Sweep 2, 2 mixed.
        var ribbonGenerationMethodDropDown = new DropDown();
        ribbonGenerationMethodDropDown.Items.Clear();
        ribbonGenerationMethodDropDown.Items.Add(LocalizeString("None", 2086));
        ribbonGenerationMethodDropDown.Items.Add(LocalizeString("Sweep 2", 2087));
        ribbonGenerationMethodDropDown.Items.Add(LocalizeString("Mixed Sweep2 / NetworkSrf", 2088));
        ribbonGenerationMethodDropDown.BindDataContext(
            Binding.Property<DropDown, int>(c => c.SelectedIndex).AfterDelay(0.1, true),
            Binding.Property<RibbonOffsetViewModel, int>(m => m.RibbonGenerationIndex));

        var addSlashButton = new Button { Text = LocalizeString("Add slash", 2499)};
        // PushPickButton, the Rhino UI helper used when a dialog lets the user pick in viewports,
        // wraps AddSlash.
        addSlashButton.Click += (_, _) => this.PushPickButton((_, _) => AddSlash());

        // Local helper for a vertically centred label; also used for the section caption below.
        Label Unit(string text) => new Label{
            Text = text,
            VerticalAlignment = VerticalAlignment.Center
        };

        addSlashButton.BindDataContext(c => c.Enabled,
            (RibbonOffsetViewModel m) => m.EnableAddSlashButton);

        // Whether alignment can be changed is decided by the view model through
        // EnableAlignCrossSections.
        var simpleCrossSectionsCheck = new CheckBox { Text = LocalizeString("Align cross sections", 2090), Checked = false };
        simpleCrossSectionsCheck.BindDataContext(c => c.Enabled, (RibbonOffsetViewModel m) => m.EnableAlignCrossSections);
        simpleCrossSectionsCheck.BindDataContext(
            Binding.Property<CheckBox, bool?>(c => c.Checked).AfterDelay(0.05, true),
            Binding.Property<RibbonOffsetViewModel, bool?>(m => m.SimpleCrossSections));
        
        var showPreviewCheck = new CheckBox { Text = LocalizeString("Preview", 2091) };
        showPreviewCheck.BindDataContext(
            Binding.Property<CheckBox, bool?>(c => c.Checked).AfterDelay(0.05, true),
            Binding.Property<RibbonOffsetViewModel, bool?>(m => m.ShowPreview));
        var exportCrossSectionsCheck = new CheckBox { Text = LocalizeString("Output cross sections", 2092) };
        // The two output checkboxes bind directly, with no delay.
        exportCrossSectionsCheck.BindDataContext(c => c.Checked, (RibbonOffsetViewModel m) => m.ExportCrossSections);
        var exportSegmentsCheck = new CheckBox { Text = LocalizeString("Output curve segments", 2235) };
        exportSegmentsCheck.BindDataContext(c => c.Checked, (RibbonOffsetViewModel m) => m.ExportSegments);

        // -- layout --
        foreach (var stepper in new[] { offsetDistance, offsetBlendRadiusInput, controlPointCount, refitValue })
        {
            // Same width for all four steppers so the numeric column lines up.
            stepper.Width = 100;
        }
        var spacing = RhinoLayout.Spacing();
        // Follows the rebuild option so the unit text greys out together with its stepper.
        var units = Unit(LocalizeString("control points", 2093));
        units.BindDataContext(
            c => c.Enabled,
            (RibbonOffsetViewModel m) => m.RebuildCurve);

        // The trailing null in a row is an empty cell after the inputs.
        var offsetOptions = new TableLayout
        {
            Spacing = spacing,
            Rows =
            {
                new TableRow(label, offsetDistance, null),
                new TableRow(offsetBlendRadiusLabel, offsetBlendRadiusInput, null),
                new TableRow(radioButtonDoNot, new TableCell(), null),
                new TableRow(radioButtonRebuild, controlPointCount, units),
                new TableRow(radioButtonRefit, refitValue, null),
            }
        };

        var ribbonOptions = new TableLayout
        {
            Spacing = spacing,
            Rows =
            {
                new TableRow { Cells = { Unit(LocalizeString("Surface creation method", 2500)),new TableCell(ribbonGenerationMethodDropDown, true) }}, 
                new TableRow(new TableCell(),new TableLayout{Rows = { new TableRow(addSlashButton,null)}}),
                new TableRow(new TableCell(), simpleCrossSectionsCheck),
                new TableRow(new TableCell(), showPreviewCheck),
            }
        };

        var outputOptions = new TableLayout
        {
            Spacing = spacing,
            Rows =
            {
                exportCrossSectionsCheck,
                exportSegmentsCheck,
            }
        };

        // Empty-text rows separate the three sections; the final null row sits below the output
        // options.
        var main = new TableLayout
        {
            Spacing = spacing,
            Rows =
            {
                new LabelSeparator{Text = LocalizeString("Offset Curve Options", 2501)},
                offsetOptions,
                new TableRow(""),
                new LabelSeparator{Text = LocalizeString("Ribbon Surface Options", 2502)},
                ribbonOptions,
                new TableRow(""),
                new LabelSeparator{Text = LocalizeString("Additional Output Options", 2503)},
                outputOptions,
                null,
            }
        };

        Content = main;
    }

    void AddSlash()
    {
        // Delegates to the view model.
        m_vm.AddSlashClick();
    }

    /// <summary>
    /// Computes the offset only when OffsetCurve is still null, so a later Shown event leaves an
    /// existing result in place.
    /// </summary>
    void RibbonOffsetCommandDialog_Shown(object sender, EventArgs e)
    {
        if (DataContext is not RibbonOffsetViewModel vm)
            return;

        // generate initial curve
        if (vm.OffsetCurve == null)
            vm.CreateRibbonOffset();
    }

    /// <summary>
    /// Cleans up the preview without cancelling the close; exceptions are reported through
    /// HostUtils and not rethrown, so closing still goes ahead.
    /// </summary>
    void RibbonOffsetCommandDialog_Closing(object sender, CancelEventArgs e)
    {
        try
        {
            if (DataContext is not RibbonOffsetViewModel vm)
                return;

            // Reset drops the preview geometry and disables the conduit without disposing it; the
            // null check covers a conduit that was never created.
            vm.DrawOffsetPreviewConduit?.Reset();
            // Redraw removes the now-disabled preview from the viewports.
            vm.Document?.Views.Redraw();
        }
        catch(Exception ex)
        {
            HostUtils.DebugString("Exception caught during RibbonOffset_Closing");
            HostUtils.ExceptionReport(ex);
        }
    }
}
