// Stand-in for the host's object enumeration filter.
using System;

namespace Rhino.DocObjects
{
  public class ObjectEnumeratorSettings
  {
    public bool NormalObjects { get; set; } = true;
    public bool LockedObjects { get; set; } = true;
    public bool HiddenObjects { get; set; }
    public bool DeletedObjects { get; set; }
    public bool ActiveObjects { get; set; } = true;
    public bool ReferenceObjects { get; set; } = true;
    public bool IncludeLights { get; set; }
    public bool IncludeGrips { get; set; }
    public bool IncludePhantoms { get; set; }
    public bool IdefObjects { get; set; }
    public bool SelectedObjectsFilter { get; set; }
    public bool VisibleFilter { get; set; }
    public ObjectType ObjectTypeFilter { get; set; } = ObjectType.AnyObject;
    string m_nameFilter;
    /// <summary>The name pattern; "*" (any name) while unset.</summary>
    public string NameFilter { get { return m_nameFilter ?? "*"; } set { m_nameFilter = value; } }
    public int LayerIndexFilter { get; set; } = -1;
    public Type ClassTypeFilter { get; set; }
    public ActiveSpace SpaceFilter { get; set; } = ActiveSpace.None;
    /// <summary>Only objects shown in this viewport: those without a viewport of their own, or of this one.</summary>
    public Display.RhinoViewport ViewportFilter { get; set; }
    public bool SubObjectSelected { get; set; }
    public int MaterialIndexFilter { get; set; } = -1;

    /// <summary>
    /// This stub never reads IncludeLights, IncludeGrips, IncludePhantoms, ActiveObjects,
    /// ReferenceObjects or SubObjectSelected, so those settings change nothing here; RhinoCommon
    /// leaves lights out while IncludeLights is false.
    /// </summary>
    internal bool Accepts(RhinoObject obj)
    {
      if (obj.IsDeleted && !DeletedObjects) return false;
      if (obj.IsHidden && !HiddenObjects) return false;
      if (obj.IsLocked && !LockedObjects) return false;
      if (obj.IsNormal && !obj.IsDeleted && !NormalObjects) return false;
      if (obj.IsInstanceDefinitionGeometry && !IdefObjects) return false;
      if (ObjectTypeFilter != ObjectType.AnyObject && (obj.ObjectType & ObjectTypeFilter) == 0) return false;
      if (SelectedObjectsFilter && obj.IsSelected(false) == 0) return false;
      if (VisibleFilter && !obj.Visible) return false;
      if (m_nameFilter != null && !Like(obj.Name, m_nameFilter)) return false;
      if (LayerIndexFilter >= 0 && obj.Attributes.LayerIndex != LayerIndexFilter) return false;
      if (ClassTypeFilter != null && !ClassTypeFilter.IsInstanceOfType(obj)) return false;
      if (SpaceFilter != ActiveSpace.None && obj.Attributes.Space != SpaceFilter) return false;
      if (MaterialIndexFilter >= 0 && obj.Attributes.MaterialIndex != MaterialIndexFilter) return false;
      if (ViewportFilter != null && obj.Attributes.ViewportId != Guid.Empty && obj.Attributes.ViewportId != ViewportFilter.Id) return false;
      return true;
    }

    static bool Like(string value, string pattern)
    {
      if (value == null) return false;
      var regex = "^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("\\*", ".*").Replace("\\?", ".") + "$";
      return System.Text.RegularExpressions.Regex.IsMatch(value, regex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
    }
  }
}
