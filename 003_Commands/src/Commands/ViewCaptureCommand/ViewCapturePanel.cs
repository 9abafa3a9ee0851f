/*
 * Builds the Eto panel for the view capture settings: a view picker with a live preview, drawing
 * options, and resolution controls. Every control binds through BindDataContext to a
 * ViewCaptureProperties, so the panel keeps no state of its own and the bindings resolve only once
 * such an object is the DataContext here or on a parent. The clipboard flag changes only the
 * transparent-background caption.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI.Controls;
using static Rhino.UI.Localization;
using Binding = Eto.Forms.Binding;

namespace Commands.Commands.ViewCaptureCommand
{
  class ViewCapturePanel : Panel
  {
    /// <summary>
    /// Everything is built and laid out in the constructor, and no control is kept in a field, so
    /// later changes to the panel must go through the bound ViewCaptureProperties.
    /// </summary>
    public ViewCapturePanel(bool clipboard)
    {
      var viewSeparator = new LabelSeparator
      {
        Text = LocalizeString("View", 876)
      };
      var optionsSeparator = new LabelSeparator
      {
        Text = LocalizeString("Options", 897)
      };
      var resolutionSeparator = new LabelSeparator
      {
        Text = LocalizeString("Resolution", 875)
      };

      // Unit
      var unitDropDown = new EnumDropDown<SizeUnit>
      {
        GetText = v => ViewCaptureProperties.units[v]
      };
      // Item captions come from the static ViewCaptureProperties.units lookup keyed by enum value,
      // so each SizeUnit member needs an entry there or GetText fails for it.
      unitDropDown.SelectedValueBinding.BindDataContext<ViewCaptureProperties>(m => m.Unit);

      // View
      var viewDropDown = new DropDown();
      // The list comes from ViewsNames and the selection is stored as a position, so ViewIndex is
      // an index into that same list.
      viewDropDown.BindDataContext(c => c.DataStore, (ViewCaptureProperties m) => m.ViewsNames);
      viewDropDown.SelectedIndexBinding.BindDataContext<ViewCaptureProperties>(m => m.ViewIndex);

      var resolutionDropDown = new EnumDropDown<Resolutions>
      {
        GetText = v => ViewCaptureProperties.resolutions[v]
      };
      // Captions come from ViewCaptureProperties.resolutions keyed by Resolutions value, and the
      // choice is written back as ResolutionSource.
      resolutionDropDown.SelectedValueBinding.BindDataContext<ViewCaptureProperties>(m => m.ResolutionSource);

      var lockAspectRatioCheckbox = new CheckBox
      {
        Text = LocalizeString("Lock viewport aspect ratio", 941)
      };
      lockAspectRatioCheckbox.CheckedBinding.BindDataContext<ViewCaptureProperties>(m => m.LockAspectRatio);
      // Enabled follows IsCustomResolution, as do the size label and the width and height
      // steppers, so all four grey out together when that property is false.
      lockAspectRatioCheckbox.BindDataContext(c => c.Enabled, (ViewCaptureProperties m) => m.IsCustomResolution);

      var sizeLabel = new Label
      {
        Text = LocalizeString("Size", 603),
        VerticalAlignment = VerticalAlignment.Center
      };
      sizeLabel.BindDataContext(c => c.Enabled, (ViewCaptureProperties m) => m.IsCustomResolution);

      // DecimalPlaces 0 with MaximumDecimalPlaces 2 shows whole numbers without a fraction but
      // keeps up to two decimals, so 12 displays as "12" and 12.5 as "12.5"; the minimum is 0.01.
      var widthNud = new NumericUpDownWithUnitParsing(true)
      {
        Width = 75,
        MinValue = 0.01,
        DecimalPlaces = 0,
        MaximumDecimalPlaces = 2
      };
      widthNud.BindDataContext(c => c.Value, (ViewCaptureProperties m) => m.Width);
      widthNud.BindDataContext(c => c.Enabled, (ViewCaptureProperties m) => m.IsCustomResolution);

      var heightNud = new NumericUpDownWithUnitParsing(true)
      {
        Width = 75,
        MinValue = 0.01,
        DecimalPlaces = 0,
        MaximumDecimalPlaces = 2
      };
      heightNud.BindDataContext(c => c.Value, (ViewCaptureProperties m) => m.Height);
      heightNud.BindDataContext(c => c.Enabled, (ViewCaptureProperties m) => m.IsCustomResolution);

      var dpiScaleLabel = new Label
      {
        Text = LocalizeString("DPI", 655),
        VerticalAlignment = VerticalAlignment.Center
      };
      // The "DPI" text set above is only the initial caption and is replaced by the bound
      // DpiScaleLabel.
      dpiScaleLabel.BindDataContext(c => c.Text, (ViewCaptureProperties m) => m.DpiScaleLabel);

      // Unlike the size steppers, this steps in tenths and cannot go below 0.1.
      var dpiScaleNud = new NumericUpDownWithUnitParsing(true)
      {
        Width = 75,
        MinValue = 0.1,
        DecimalPlaces = 0,
        MaximumDecimalPlaces = 2,
        Increment = 0.1
      };
      dpiScaleNud.BindDataContext(c => c.Value, (ViewCaptureProperties m) => m.DpiScale);

      var pixelSizeLabel = new Label
      {
        Text = LocalizeString("()", 656),
        Wrap = WrapMode.None,
        VerticalAlignment = VerticalAlignment.Center
      };
      // The "()" placeholder is replaced by ResolutionInPixels, and WrapMode.None keeps that text
      // on one line.
      pixelSizeLabel.BindDataContext(c => c.Text, (ViewCaptureProperties m) => m.ResolutionInPixels);

      var drawGridCheckBox = new CheckBox
      {
        Text = LocalizeString("Grid", 898)
      };
      drawGridCheckBox.CheckedBinding.BindDataContext<ViewCaptureProperties>(m => m.DrawGrid);

      var drawAxisCheckBox = new CheckBox
      {
        Text = LocalizeString("World axes", 657)
      };
      drawAxisCheckBox.CheckedBinding.BindDataContext<ViewCaptureProperties>(m => m.DrawAxes);

      var drawCPlaneAxisCheckBox = new CheckBox
      {
        Text = LocalizeString("CPlane axes", 659)
      };
      drawCPlaneAxisCheckBox.CheckedBinding.BindDataContext<ViewCaptureProperties>(m => m.DrawGridAxes);

      var transparentText = LocalizeString("Transparent background (png and tiff formats only)", 726);
      // The clipboard caption drops the note about png and tiff formats.
      if (clipboard)
        transparentText = LocalizeString("Transparent background", 727);
      var transparentBackgroundCheckBox = new CheckBox
      {
        Text = transparentText
      };
      transparentBackgroundCheckBox.CheckedBinding.BindDataContext<ViewCaptureProperties>(m => m.Transparent);
      // Checked and Enabled come from separate properties, so the box can keep a checked value
      // while disabled.
      transparentBackgroundCheckBox.BindDataContext(c => c.Enabled, (ViewCaptureProperties m) => m.TransparentEnabled);

      var passesLabel = new Label
      {
        Text = LocalizeString("Number of passes", 899),
        VerticalAlignment = VerticalAlignment.Center
      };
      // The label and the passes stepper use Visible rather than Enabled, so both disappear when
      // IsRaytrace is false.
      passesLabel.BindDataContext(c => c.Visible, (ViewCaptureProperties m) => m.IsRaytrace);

      // At least one pass is required, and the value moves in whole steps of 1.
      var passesNud = new NumericUpDownWithUnitParsing(true)
      {
        Width = 75,
        MinValue = 1,
        DecimalPlaces = 0,
        MaximumDecimalPlaces = 2,
        Increment = 1
      };
      passesNud.BindDataContext(c => c.Value, (ViewCaptureProperties m) => m.Passes);
      passesNud.BindDataContext(c => c.Visible, (ViewCaptureProperties m) => m.IsRaytrace);

      // Preview

      var previewImageView = new ImageView();
      // The image picks up ViewBitmap changes only after a 1.0-second delay, not on every property
      // change.
      previewImageView.BindDataContext(c => c.Image, Binding.Property((ViewCaptureProperties m) => m.ViewBitmap).AfterDelay(1.0, true));
      var panel = new Panel
      {
        Content = previewImageView
      };
      // The wrapping panel takes its size from BitmapSize, so the preview area matches the bitmap
      // dimensions.
      panel.BindDataContext(c => c.Size, (ViewCaptureProperties m) => m.BitmapSize);

      // This single spacing value is shared by every table, and its Height also spaces the outer
      // stack.
      var spacing = RhinoLayout.Spacing();
      var viewLayout = new TableLayout
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow(viewDropDown),
          new TableRow(panel)
        }
      };

      // Options
      var commonResolutionDropDown = new TableLayout
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow(
            sizeLabel,
            new TableLayout
            {
              Spacing = spacing,
              Rows =
              {
                new TableRow(widthNud, new Label{Text = "x", VerticalAlignment = VerticalAlignment.Center}, heightNud, unitDropDown, null)
              }
            }),
          new TableRow(dpiScaleLabel, new TableLayout
          {
            Rows =
            {
              new TableRow(dpiScaleNud, null)
            }
          }),
          new TableRow(new Label
          {
            Text = LocalizeString("Image size", 934),
            VerticalAlignment = VerticalAlignment.Center
          }, pixelSizeLabel),
          new TableRow(passesLabel, new TableLayout
          {
            Rows =
            {
              new TableRow(passesNud, null)
            }
          })
        }
      };

      // Null cells in the inner table rows act as stretch spacers that keep the steppers to the
      // left. The empty Label items add vertical gaps between sections. Only the view layout is
      // marked to expand, so extra height goes to the preview.
      Content = new StackLayout
      {
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Spacing = spacing.Height,
        Items =
        {
          new StackLayoutItem(viewSeparator, HorizontalAlignment.Stretch),
          new StackLayoutItem(viewLayout, HorizontalAlignment.Stretch, true),
          new Label(),
          new StackLayoutItem(optionsSeparator, HorizontalAlignment.Stretch),
          new TableLayout
          {
            Spacing = spacing,
            Rows = {	drawGridCheckBox, drawAxisCheckBox, drawCPlaneAxisCheckBox, transparentBackgroundCheckBox }
          },
          new Label(),
          new StackLayoutItem(resolutionSeparator, HorizontalAlignment.Stretch),
          new TableLayout
          {
            Spacing = spacing,
            Rows = {	resolutionDropDown, lockAspectRatioCheckbox, commonResolutionDropDown }
          }
        }
      };
    }
  }
}
