// Stand-in for the host's skylight settings.
using System;

namespace Rhino.Render
{
  public class Skylight : IDisposable
  {
    /// <summary>Raised when the skylight of a document changes.</summary>
    public static event EventHandler<RenderPropertyChangedEvent> Changed;
    public bool Enabled { get; set; }
    public double ShadowIntensity { get; set; } = 1.0;
    public Guid EnvironmentId { get; set; }
    public bool EnvironmentOverride { get; set; }
    public void Dispose() { }
  }
}
