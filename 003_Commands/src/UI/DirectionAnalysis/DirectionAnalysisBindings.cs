/*
 * Fluent extension methods that bind Direction analysis controls to DirectionAnalysisViewModel
 * properties and return the same control, so a layout can be built in a single expression.
 */
using System;
using System.Linq.Expressions;
using Eto.Forms;

namespace Commands.UI.DirectionAnalysis
{
  /// <summary>Binding helpers of the Direction analysis panel: its controls bind to DirectionAnalysisViewModel.</summary>
  static class DirectionAnalysisBindings
  {
    public static CheckBox BindChecked(this CheckBox checkBox, Expression<Func<DirectionAnalysisViewModel, bool>> property)
    {
      // The nullable checked state maps to bool, and the indeterminate (null) state reads as
      // false.
      checkBox.CheckedBinding.Convert(c => c ?? false, b => b).BindDataContext(property);
      return checkBox;
    }

    public static T BindEnabled<T>(this T control, Expression<Func<DirectionAnalysisViewModel, bool>> property) where T : Control
    {
      control.BindDataContext(c => c.Enabled, property, DualBindingMode.OneWay);
      return control;
    }

    public static Button OnClick(this Button button, EventHandler<EventArgs> handler)
    {
      button.Click += handler;
      return button;
    }
  }
}
