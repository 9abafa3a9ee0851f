// Stand-in for the host's attribute that describes a plug-in's render content class.
using System;

namespace Rhino.Render
{
  [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
  public sealed class CustomRenderContentAttribute : Attribute
  {
    public CustomRenderContentAttribute(string renderEngineGuid = "", bool imageBased = false, string category = "General", bool is_elevated = false, bool is_built_in = false, bool is_private = false)
    {
      RenderEngineId = string.IsNullOrEmpty(renderEngineGuid) ? Guid.Empty : new Guid(renderEngineGuid);
      ImageBased = imageBased;
      Category = category;
      IsElevated = is_elevated;
      IsBuiltIn = is_built_in;
      IsPrivate = is_private;
    }
    public Guid RenderEngineId { get; }
    public bool ImageBased { get; set; }
    public string Category { get; set; }
    public bool IsElevated { get; set; }
    public bool IsBuiltIn { get; set; }
    public bool IsPrivate { get; set; }
    public bool IsLinear { get; set; }
    public bool IsHdrCapable { get; set; }
    public bool IsNormalMap { get; set; }
  }
}
