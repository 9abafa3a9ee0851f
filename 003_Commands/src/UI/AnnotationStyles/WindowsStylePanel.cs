/*
 * Hosts a single StylePanel for one style and keeps that panel's DataContext in step with its own.
 * It raises a flag on the current StyleViewModel while the swap happens.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;
using System;

namespace Commands.UI.AnnotationStyles
{
  class WindowsStylePanel : StyleBasePanel
  {
    public WindowsStylePanel(StylesOptionsDialogPage optionsPage, StylesViewModel stylesViewModel, StyleViewModel styleViewModel)
      : base(false)
    {
      StylesOptionsPage = optionsPage;
      // Setting DataContext here runs OnDataContextChanged before StylePanel exists, so the null
      // guard there returns early.
      this.DataContext = styleViewModel;
      StylesModel = stylesViewModel;
      // StylesModel must be assigned before this call, because InitializeComponents reads its
      // Document to build the StylePanel.
      InitializeComponents();
    }

    protected override void OnDataContextChanged(EventArgs e)
    {
      base.OnDataContextChanged(e);
      if (this.StylePanel == null)
        return;

      // styleModel is captured before the assignment, so the flag is raised and then lowered on
      // that same object.
      var styleModel = this.StylePanel.StyleViewModel;
      if (styleModel != null)
        styleModel.DataContextIsChaning = true;

      this.StylePanel.DataContext = this.DataContext;

      if (styleModel != null)
        styleModel.DataContextIsChaning = false;
    }

    private void InitializeComponents()
    {
      StylePanel = new StylePanel(StylesModel?.Document);

      var layout = new TableLayout();
      layout.Padding = new Padding(StandardLayout.Padding.Left, StandardLayout.Padding.Top, 0, StandardLayout.Padding.Bottom);
      layout.Spacing = StandardLayout.Spacing;
      layout.Rows.Add(new TableRow(StylePanel) { ScaleHeight = true });
      Content = layout;
    }

    public StylePanel StylePanel { get; private set; }

    public StylesOptionsDialogPage StylesOptionsPage { get; }

    public StylesViewModel StylesModel { get; }
  }
}
