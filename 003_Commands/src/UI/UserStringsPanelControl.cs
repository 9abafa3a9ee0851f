using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;

namespace Commands.UI
{
  /// <summary>
  /// The user text editor: the key/value pairs of the document (Document User Text) or of the
  /// selected objects' attributes (Attribute User Text). A value written as a text field formula
  /// (%&lt;...&gt;%) shows its result; keys whose values differ between the objects show "(varies)".
  /// OnApply writes the edited pairs back.
  /// </summary>
  [Guid("6D4B8B5A-5D3E-4E2F-A5B2-0D1C2E3F4A5B")]
  public class UserStringsPanelControl : Panel
  {
    public const string Varies = "(varies)";
    readonly RhinoDoc m_doc;
    RhinoObject[] m_objects = new RhinoObject[0];
    readonly GridView m_grid;

    public static Guid PanelId => typeof(UserStringsPanelControl).GUID;

    /// <summary>The pairs shown, in the order shown.</summary>
    public ObservableCollection<UserStringItem> Items { get; } = new ObservableCollection<UserStringItem>();

    /// <summary>Attribute user text of the objects given to InitializeControls.</summary>
    public UserStringsPanelControl() : this(null) { }

    /// <summary>Document user text of the document.</summary>
    public UserStringsPanelControl(RhinoDoc doc)
    {
      m_doc = doc;
      m_grid = new GridView { DataStore = Items, AllowMultipleSelection = true };
      m_grid.Columns.Add(new GridColumn { HeaderText = "Key", Editable = true, DataCell = new TextBoxCell(nameof(UserStringItem.Key)) });
      m_grid.Columns.Add(new GridColumn { HeaderText = "Value", Editable = true, DataCell = new TextBoxCell(nameof(UserStringItem.Value)) });
      Content = m_grid;
      if (m_doc != null)
        Load(Enumerable.Range(0, m_doc.Strings.Count).Select(i => new KeyValuePair<string, string>(m_doc.Strings.GetKey(i), m_doc.Strings.GetValue(i))).ToList(), null);
    }

    void Load(IList<KeyValuePair<string, string>> pairs, RhinoObject formulaObject)
    {
      Items.Clear();
      foreach (var pair in pairs)
      {
        var item = new UserStringItem { Key = pair.Key, Formula = pair.Value ?? string.Empty, Value = pair.Value ?? string.Empty };
        if (pair.Value != null && pair.Value.StartsWith("%<") && pair.Value.EndsWith(">%"))
          item.Value = RhinoApp.ParseTextField(pair.Value, formulaObject, null);
        Items.Add(item);
      }
    }

    /// <summary>Shows the attribute user text of the objects.</summary>
    public void InitializeControls(RhinoObject[] objects)
    {
      m_objects = objects ?? new RhinoObject[0];
      var keys = new List<string>();
      foreach (var obj in m_objects)
        foreach (var key in obj.Attributes.GetUserStrings().AllKeys)
          if (!keys.Contains(key)) keys.Add(key);
      var pairs = new List<KeyValuePair<string, string>>();
      foreach (var key in keys)
      {
        var values = m_objects.Select(o => o.Attributes.GetUserString(key)).Distinct().ToList();
        pairs.Add(new KeyValuePair<string, string>(key, values.Count == 1 ? values[0] : Varies));
      }
      Load(pairs, m_objects.Length == 1 ? m_objects[0] : null);
    }

    /// <summary>Adds a pair (or sets the value of the key).</summary>
    public void SetItem(string key, string value)
    {
      var item = Items.FirstOrDefault(i => i.Key == key);
      if (item == null) Items.Add(new UserStringItem { Key = key, Value = value, Formula = value });
      else { item.Value = value; item.Formula = value; }
    }

    public bool RemoveItem(string key)
    {
      var item = Items.FirstOrDefault(i => i.Key == key);
      return item != null && Items.Remove(item);
    }

    /// <summary>
    /// Writes the pairs back: to the document's user text, or to each object's attributes. A value
    /// left at "(varies)" keeps each object's own value; keys removed from the list are deleted.
    /// </summary>
    public bool OnApply()
    {
      var items = Items.Where(i => !string.IsNullOrWhiteSpace(i.Key)).ToList();
      if (m_doc != null)
      {
        foreach (var key in Enumerable.Range(0, m_doc.Strings.Count).Select(i => m_doc.Strings.GetKey(i)).ToList())
          if (items.All(i => i.Key != key)) m_doc.Strings.Delete(key);
        foreach (var item in items)
          m_doc.Strings.SetString(item.Key, Stored(item));
        return true;
      }
      foreach (var obj in m_objects)
      {
        var doc = obj.Document;
        if (doc == null) continue;
        var attributes = obj.Attributes.Duplicate();
        foreach (var key in attributes.GetUserStrings().AllKeys)
          if (items.All(i => i.Key != key)) attributes.DeleteUserString(key);
        foreach (var item in items)
          if (Stored(item) != Varies) attributes.SetUserString(item.Key, Stored(item));
        doc.Objects.ModifyAttributes(obj, attributes, true);
      }
      return true;
    }

    /// <summary>The formula while the shown value is still its result, else the value typed.</summary>
    string Stored(UserStringItem item)
    {
      var formula = item.Formula ?? string.Empty;
      if (formula.StartsWith("%<") && formula.EndsWith(">%") &&
          item.Value == RhinoApp.ParseTextField(formula, m_objects.Length == 1 ? m_objects[0] : null, null))
        return formula;
      return item.Value ?? string.Empty;
    }
  }
}
