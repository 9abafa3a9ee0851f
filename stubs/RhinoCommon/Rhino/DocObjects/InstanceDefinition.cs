// Stand-in for the host's block definition: named geometry kept with its attributes.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects
{
  [Serializable]
  public class InstanceDefinition : Geometry.InstanceDefinitionGeometry
  {
    internal List<RhinoObject> m_objects = new List<RhinoObject>();

    internal InstanceDefinition() { }

    public string Description { get; internal set; }
    public string Url { get; internal set; }
    public string UrlDescription { get; internal set; }
    public bool IsTenuous => false;
    public DateTime ModifyTime { get; internal set; } = DateTime.Now;

    public InstanceDefinitionArchiveFileStatus ArchiveFileStatus
    {
      get
      {
        if (!IsLinkedType && string.IsNullOrEmpty(SourceArchive)) return InstanceDefinitionArchiveFileStatus.NotALinkedInstanceDefinition;
        if (string.IsNullOrEmpty(SourceArchive) || !System.IO.File.Exists(SourceArchive)) return InstanceDefinitionArchiveFileStatus.LinkedFileNotFound;
        return System.IO.File.GetLastWriteTime(SourceArchive) > ModifyTime ? InstanceDefinitionArchiveFileStatus.LinkedFileIsNewer : InstanceDefinitionArchiveFileStatus.LinkedFileIsUpToDate;
      }
    }

    public int ObjectCount => m_objects.Count;
    public RhinoObject Object(int index) { return index >= 0 && index < m_objects.Count ? m_objects[index] : null; }
    public RhinoObject[] GetObjects() { return m_objects.ToArray(); }
    /// <summary>A preview image of the block: the stand-in draws nothing, so a blank image of the size.</summary>
    public System.Drawing.Bitmap CreatePreviewBitmap(Display.DefinedViewportProjection definedViewportProjection, Display.DisplayMode displayMode, System.Drawing.Size bitmapSize)
    {
      return new System.Drawing.Bitmap(System.Math.Max(1, bitmapSize.Width), System.Math.Max(1, bitmapSize.Height));
    }
    /// <summary>A preview image of the block (blank, as above); the size is scaled by the display's DPI scale (1 here) when asked.</summary>
    public System.Drawing.Bitmap CreatePreviewBitmap(Display.DefinedViewportProjection definedViewportProjection, System.Drawing.Size bitmapSize, bool applyDpiScaling)
    {
      return CreatePreviewBitmap(definedViewportProjection, default(Display.DisplayMode), bitmapSize);
    }
    public int[] GetObjectIds() { return null; }

    /// <summary>The document objects that place this definition: wheretoLook 0 = top level, 1 = also nested, 2 = everywhere.</summary>
    public InstanceObject[] GetReferences(int wheretoLook)
    {
      if (Document == null) return new InstanceObject[0];
      return Document.Objects.OfType<InstanceObject>().Where(o => o.InstanceDefinitionId == Id).ToArray();
    }
    public int UseCount() { return GetReferences(0).Length; }
    public int UseCount(out int topLevelReferenceCount, out int nestedReferenceCount)
    {
      topLevelReferenceCount = UseCount();
      nestedReferenceCount = Document == null ? 0 : Document.InstanceDefinitions.Count(d => d.Id != Id && d.m_objects.Any(o => (o.Geometry as Geometry.InstanceReferenceGeometry)?.ParentIdefId == Id));
      return topLevelReferenceCount + nestedReferenceCount;
    }
    public bool InUse(int wheretoLook) { return UseCount() > 0; }
    /// <summary>The definitions whose geometry places this one.</summary>
    public InstanceDefinition[] GetContainers()
    {
      if (Document == null) return new InstanceDefinition[0];
      return Document.InstanceDefinitions.Where(d => d.m_objects.Any(o => (o.Geometry as Geometry.InstanceReferenceGeometry)?.ParentIdefId == Id)).ToArray();
    }
    public override string ToString() { return Name ?? string.Empty; }
  }
}
