// Stand-in for the host's document render settings: sun, skylight, ground plane and environments.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.Render
{
  public class RenderSettings : Runtime.CommonObject
  {
    public enum EnvironmentUsage { Background = 0, Reflection = 1, Skylighting = 2 }
    public enum EnvironmentPurpose { Standard = 0, ForBackground = 1, ForReflectionAndRefraction = 2, ForLighting = 3, ForRendering = 4 }

    readonly RhinoDoc m_doc;
    readonly Dictionary<EnvironmentUsage, Guid> m_environment_ids = new Dictionary<EnvironmentUsage, Guid>();
    readonly Dictionary<EnvironmentUsage, bool> m_environment_overrides = new Dictionary<EnvironmentUsage, bool>();

    public RenderSettings() { }
    internal RenderSettings(RhinoDoc doc) { m_doc = doc; }

    public Sun Sun { get; } = new Sun();
    public Skylight Skylight { get; } = new Skylight();
    public GroundPlane GroundPlane { get; } = new GroundPlane();
    public Color AmbientLight { get; set; } = Color.Black;
    public Color BackgroundColorTop { get; set; } = Color.White;
    public Color BackgroundColorBottom { get; set; } = Color.White;
    public Size ImageSize { get; set; } = new Size(640, 480);
    public int ImageDpi { get; set; } = 72;
    public bool UseViewportSize { get; set; } = true;
    public bool UseHiddenLights { get; set; }
    public bool ScaleBackgroundToFit { get; set; }
    public bool TransparentBackground { get; set; }
    public string NamedView { get; set; }
    public string Snapshot { get; set; }
    public string SpecificViewport { get; set; }

    public Display.BackgroundStyle BackgroundStyle { get; set; } = Display.BackgroundStyle.SolidColor;
    public Dithering Dithering { get; } = new Dithering();
    public LinearWorkflow LinearWorkflow { get; } = new LinearWorkflow();
    public RenderChannels RenderChannels { get; } = new RenderChannels();

    /// <summary>A copy of the settings (with copies of the sun, skylight, ground plane and the other groups), for the same document.</summary>
    public RenderSettings Duplicate()
    {
      var copy = new RenderSettings(m_doc);
      CopyProperties(this, copy);
      foreach (var kv in m_environment_ids) copy.m_environment_ids[kv.Key] = kv.Value;
      foreach (var kv in m_environment_overrides) copy.m_environment_overrides[kv.Key] = kv.Value;
      return copy;
    }
    // Settable properties are copied; groups without a setter are copied into the copy's own group.
    static void CopyProperties(object from, object to)
    {
      foreach (var p in from.GetType().GetProperties())
      {
        if (p.GetIndexParameters().Length > 0 || !p.CanRead) continue;
        var value = p.GetValue(from);
        if (p.CanWrite && p.GetSetMethod() != null) p.SetValue(to, value);
        else if (value != null && p.DeclaringType == from.GetType() && value.GetType().Namespace == typeof(RenderSettings).Namespace && !(value is System.Collections.IEnumerable))
          CopyProperties(value, p.GetValue(to));
      }
    }

    /// <summary>The settings with their current values (the document keeps them up to date).</summary>
    public RenderSettings UpdateDefaults() { return this; }
    public Guid RenderEnvironmentId(EnvironmentUsage usage) { return m_environment_ids.TryGetValue(usage, out var id) ? id : Guid.Empty; }
    public void SetRenderEnvironmentId(EnvironmentUsage usage, Guid id) { m_environment_ids[usage] = id; }
    public bool RenderEnvironmentOverride(EnvironmentUsage usage) { return m_environment_overrides.TryGetValue(usage, out var on) && on; }
    public void SetRenderEnvironmentOverride(EnvironmentUsage usage, bool on) { m_environment_overrides[usage] = on; }
    /// <summary>The environment used for the purpose: the overriding one when set, else none.</summary>
    public RenderEnvironment RenderEnvironment(EnvironmentUsage usage, EnvironmentPurpose purpose)
    {
      var id = RenderEnvironmentId(usage);
      if (id == Guid.Empty || m_doc == null) return null;
      return m_doc.RenderEnvironments.Find(id);
    }
  }
}
