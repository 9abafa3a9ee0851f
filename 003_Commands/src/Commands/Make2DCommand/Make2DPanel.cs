/*
 * Builds the Make2D options panel as one vertical stack of labels, drop-downs, check boxes and a
 * text box, each bound through BindDataContext to a Make2DProperties data context. The controls
 * keep no values of their own: edits go through that object's setters, and its PropertyChanged
 * notifications refresh the controls. The only choice made here is whether the clipping plane row
 * exists.
 */
using Eto.Forms;
using Rhino.UI;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>
  /// The Make2D dialog's options, bound to the <see cref="Make2DProperties"/> data context: the
  /// view, layout and output properties, which curves to make (clipping plane intersections only
  /// when the model has clipping planes), grouping, and the output layer.
  /// </summary>
  class Make2DPanel : Panel
  {
    public Make2DPanel(bool isClippingPlanes)
    {
      var view = new DropDown();
      // Each item is already a view name, so the item itself is used as its display text.
      view.ItemTextBinding = Binding.Delegate<object, string>(o => o as string);
      // ViewNames is a string array; it is cast to IEnumerable<object> because that is the type
      // DataStore takes.
      view.BindDataContext(c => c.DataStore, Binding.Delegate((Make2DProperties m) => (System.Collections.Generic.IEnumerable<object>)m.ViewNames));
      // The index is bound two-way to ViewIndex, whose setter clamps it to the list's range.
      view.SelectedIndexBinding.BindDataContext((Make2DProperties m) => m.ViewIndex);

      var layout = new EnumDropDown<LayoutStyle>();
      layout.SelectedValueBinding.BindDataContext((Make2DProperties m) => m.LayoutStyle);
      var properties = new EnumDropDown<OutputProperties>();
      properties.SelectedValueBinding.BindDataContext((Make2DProperties m) => m.OutputProperties);

      CheckBox Check(string text, System.Linq.Expressions.Expression<System.Func<Make2DProperties, bool>> property)
      {
        var box = new CheckBox { Text = text };
        // CheckBox.Checked is a nullable bool, so the converter turns null (the indeterminate
        // state) into false before it reaches the bool property.
        box.CheckedBinding.Convert(b => b == true, b => b).BindDataContext(property);
        return box;
      }

      var layerName = new TextBox();
      layerName.TextBinding.BindDataContext((Make2DProperties m) => m.LayerName);

      var rows = new StackLayout { Spacing = 4, HorizontalContentAlignment = HorizontalAlignment.Stretch };
      rows.Items.Add(new Label { Text = LOC.STR("View") });
      rows.Items.Add(view);
      rows.Items.Add(new Label { Text = LOC.STR("Layout") });
      rows.Items.Add(layout);
      rows.Items.Add(new Label { Text = LOC.STR("Properties") });
      rows.Items.Add(properties);
      rows.Items.Add(Check(LOC.STR("Tangent edges"), m => m.ShowTangents));
      rows.Items.Add(Check(LOC.STR("Hidden lines"), m => m.CreateHidden));
      rows.Items.Add(Check(LOC.STR("Scene silhouette"), m => m.CreateSceneSilhouette));
      // Without clipping planes this row is left out. CreateClippingPlaneIntersections then keeps
      // its loaded or default value, which is true, and no control can change it.
      if (isClippingPlanes)
        rows.Items.Add(Check(LOC.STR("Clipping plane intersections"), m => m.CreateClippingPlaneIntersections));
      rows.Items.Add(Check(LOC.STR("View rectangle"), m => m.ShowViewRectangle));
      rows.Items.Add(Check(LOC.STR("Group output"), m => m.CreateGroup));
      rows.Items.Add(Check(LOC.STR("Register with previous"), m => m.RegisterWithPrevious));
      rows.Items.Add(new Label { Text = LOC.STR("Layer name") });
      rows.Items.Add(layerName);
      Content = rows;
      Padding = new Eto.Drawing.Padding(8);
    }
  }
}
