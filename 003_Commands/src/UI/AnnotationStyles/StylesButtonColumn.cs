/*
 * Builds the vertical column of annotation style controls: action buttons, a divider and two
 * scaling checkboxes. Each click handler calls into the StylesViewModel found in the inherited
 * DataContext. Enabled and checked states come from BindDataContext bindings to that view model's
 * properties. The Windows branch uses separate New and Delete buttons, while other hosts use one
 * AddRemoveButton. Properties for the branch not taken stay null.
 */
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Eto.Forms;
using System;
using Rhino.Runtime;

namespace Commands.UI.AnnotationStyles
{
  class StylesButtonColumn : StackLayout
  {
    public StylesButtonColumn()
    {
      Padding = Eto.Drawing.Padding.Empty;
      Spacing = StandardLayout.Spacing.Height;
      if (HostUtils.RunningOnWindows)
      {
        ButtonNew = new Button { Text = Localization.LocalizeString("New...", this, 1043) };
        // The null-conditional call makes a click do nothing while DataContext is not a
        // StylesViewModel.
        ButtonNew.Click += (object sender, EventArgs args) => StylesViewModel?.CreateNewStyle();

        ButtonDelete = new Button { Text = Localization.LocalizeString("Delete...", this, 1144) };
        ButtonDelete.Click += (object sender, EventArgs args) => StylesViewModel?.DeleteSelectedItems();

        // Bind the Delete button to EnableDelete
        ButtonDelete.BindDataContext((c) => c.Enabled, (StylesViewModel m) => m.EnableDelete);
      }
      else
      {
        // RemoveEnabled starts false and is then driven by the EnableDelete binding below, so
        // removal stays off until the view model allows it.
        AddRemoveBtn = new AddRemoveButton("mac-small")
        {
          AddEnabled = true,
          AddCommand = new Command((object sender, EventArgs e) => StylesViewModel?.CreateNewStyle()),
          RemoveEnabled = false,
          RemoveCommand = new Command((object sender, EventArgs e) => StylesViewModel?.DeleteSelectedItems())
        };

        // Bind the Remove to EnableDelete
        AddRemoveBtn.BindDataContext((c) => c.RemoveEnabled, (StylesViewModel m) => m.EnableDelete);
      }
      ButtonMatch = new Button { Text = Localization.LocalizeString("Match...", this, 1044) };
      ButtonMatch.BindDataContext((c) => c.Enabled, (StylesViewModel m) => m.EnableMatch);
      ButtonMatch.Click += (object sender, EventArgs args) => StylesViewModel?.SelectedItemsMatch();

      ButtonImport = new Button { Text = Localization.LocalizeString("Import...", this, 1045) };
      ButtonImport.Click += (object sender, EventArgs args) => StylesViewModel?.Import();

      ButtonEdit = new Button { Text = Localization.LocalizeString("Edit...", this, 1143) };
      // Bind the Edit to EnableEdit
      ButtonEdit.BindDataContext((c) => c.Enabled, (StylesViewModel m) => m.EnableEdit);
      ButtonEdit.Click += (object sender, EventArgs args) => StylesViewModel?.EditSelectedStyle();

      // ThreeState is off so the box has only checked and unchecked states to bind to the view
      // model flag.
      ModelScaleCheck = new CheckBox() { Text = Localization.LocalizeString("Enable model space scaling", 91), ThreeState = false};
      ModelScaleCheck.BindDataContext((c) => c.Checked, (StylesViewModel m) => m.ModelSpaceAnnotationScalingEnabled);
      
      LayoutScaleCheck = new CheckBox() { Text = Localization.LocalizeString("Enable layout space scaling", 1263), ThreeState = false };
      LayoutScaleCheck.BindDataContext((c) => c.Checked, (StylesViewModel m) => m.LayoutSpaceAnnotationScalingEnabled);

      // Stack order is the on-screen order, so New, Match and Import come first on Windows.
      if (HostUtils.RunningOnWindows)
      {
        // add windows dialog
        Items.Add(ButtonNew);
        Items.Add(ButtonMatch);
        Items.Add(ButtonImport);
      }
      else
      {
        // add mac dialog
        Items.Add(AddRemoveBtn);
        // Match and Import share one row, with an empty cell after them.
        Items.Add(new TableLayout(new TableRow(ButtonMatch, ButtonImport, null)));
      }

      // add common
      if (HostUtils.RunningOnWindows)
      {
        // Edit and Delete are added only on Windows; on other hosts ButtonEdit is still created
        // and bound but not placed in the layout.
        Items.Add(ButtonEdit);
        Items.Add(ButtonDelete);
      }

      // add divider
      Items.Add(new Divider { Height = 20 });

      // add checkboxes
      Items.Add(ModelScaleCheck);
      Items.Add(LayoutScaleCheck);
    }
    /// <summary>
    /// The "as" cast yields null for any other DataContext type, which is why every handler uses
    /// "?.".
    /// </summary>
    StylesViewModel StylesViewModel => DataContext as StylesViewModel;

    public AddRemoveButton AddRemoveBtn { get;  }
    public Button ButtonNew { get; }
    public Button ButtonMatch { get; }
    public Button ButtonImport { get; }
    public Button ButtonEdit { get; }
    public Button ButtonDelete { get; }
    public CheckBox ModelScaleCheck { get; }

    public CheckBox LayoutScaleCheck { get; }
  }
}
