namespace Grasshopper.Special
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Windows.Forms;
  using GH_IO.Serialization;
  using Kernel;
  using Kernel.Data;
  using Kernel.Types;

  /// <summary>
  /// A parameter that lists the distinct values flowing into it and lets the user pick some of
  /// them: only the picked values flow out, in their branches. With nothing picked, nothing flows
  /// out. Values are told apart, and picks remembered, by their text.
  /// </summary>
  public abstract class ValueSet<T> : GH_Param<T> where T : class, IGH_Goo
  {
    protected ValueSet(string name, string nickname, string description, string category, string subcategory)
      : base(new GH_InstanceDescription(name, nickname, description, category, subcategory)) { }

    readonly List<T> _values = new List<T>();
    readonly SortedSet<string> _selected = new SortedSet<string>(StringComparer.Ordinal);

    static string KeyOf(T value) => value?.ToString() ?? string.Empty;

    /// <summary>
    /// The distinct values that came in during the last solution, in order of arrival.
    /// </summary>
    public IReadOnlyList<T> Values => _values;

    /// <summary>
    /// Whether the value is picked.
    /// </summary>
    public bool IsSelected(T value) => _selected.Contains(KeyOf(value));

    /// <summary>
    /// Picks or drops a value.
    /// </summary>
    public void SetSelected(T value, bool selected)
    {
      if (selected ? _selected.Add(KeyOf(value)) : _selected.Remove(KeyOf(value)))
        ExpireSolution(true);
    }

    protected override void CollectVolatileData_FromSources()
    {
      base.CollectVolatileData_FromSources();

      _values.Clear();
      var keys = new HashSet<string>(StringComparer.Ordinal);
      foreach (var value in m_data.AllData(true).OfType<T>())
        if (keys.Add(KeyOf(value)))
          _values.Add(value);

      var picked = new GH_Structure<T>();
      for (int p = 0; p < m_data.PathCount; p++)
      {
        var path = m_data.Paths[p];
        foreach (var value in m_data.Branches[p])
          if (value is object && _selected.Contains(KeyOf(value)))
            picked.Append(value, path);
      }
      m_data.Clear();
      for (int p = 0; p < picked.PathCount; p++)
        m_data.AppendRange(picked.Branches[p], picked.Paths[p]);
    }

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);
      if (_values.Count == 0) return;

      Menu_AppendSeparator(menu);
      foreach (var value in _values)
      {
        var item = value;
        Menu_AppendItem(menu, KeyOf(item), (s, e) => { RecordUndoEvent("Pick value"); SetSelected(item, !IsSelected(item)); }, true, IsSelected(item));
      }
    }

    public override bool Write(GH_IWriter writer)
    {
      writer.SetInt32("SelectedCount", _selected.Count);
      int i = 0;
      foreach (var key in _selected)
        writer.SetString("Selected", i++, key);
      return base.Write(writer);
    }

    public override bool Read(GH_IReader reader)
    {
      _selected.Clear();
      if (reader.ItemExists("SelectedCount"))
      {
        int count = reader.GetInt32("SelectedCount");
        for (int i = 0; i < count; i++)
          _selected.Add(reader.GetString("Selected", i));
      }
      return base.Read(reader);
    }
  }
}
