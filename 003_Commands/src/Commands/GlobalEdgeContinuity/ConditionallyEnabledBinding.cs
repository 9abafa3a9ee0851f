using System;
using System.ComponentModel;
using System.Linq.Expressions;
using Eto.Forms;

namespace Commands.Commands.GlobalEdgeContinuity
{
  /// <summary>
  /// Binds a control's value to a view model property and keeps the control enabled only while the
  /// view model lets that property be edited (its "CanEdit" + name change is followed).
  /// </summary>
  static class ConditionallyEnabledBinding
  {
    public static void BindConditionallyEnabled<TControl, TControlValue, TModel, TValue>(
      this TControl control,
      Expression<Func<TControl, TControlValue>> controlProperty,
      TModel model,
      Expression<Func<TModel, TValue>> modelProperty)
      where TControl : Control
      where TModel : IConditionallyEditableProperty, INotifyPropertyChanged
    {
      var body = modelProperty.Body is UnaryExpression u ? u.Operand : modelProperty.Body;
      var name = ((MemberExpression)body).Member.Name;
      var binding = Binding.Property(modelProperty).Convert(
        v => (TControlValue)Convert.ChangeType(v, typeof(TControlValue)),
        c => (TValue)Convert.ChangeType(c, typeof(TValue)));
      control.Bind(controlProperty, model, binding);
      control.Enabled = model.CanEdit(name);
      model.PropertyChanged += (s, e) =>
      {
        if (e.PropertyName == "CanEdit" + name)
          control.Enabled = model.CanEdit(name);
      };
    }
  }
}
