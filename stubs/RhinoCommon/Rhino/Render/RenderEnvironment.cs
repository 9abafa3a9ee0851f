// Stand-in for the host's render environment: a background colour and fields.
using System;
using System.Drawing;
using Rhino.Display;

namespace Rhino.Render
{
  public abstract class RenderEnvironment : RenderContent
  {
    protected RenderEnvironment() { }
    internal override string Kind => "environment";

    /// <summary>A basic environment with the simulation's background colour (field "background-color").</summary>
    public static RenderEnvironment NewBasicEnvironment(SimulatedEnvironment environment) { return NewBasicEnvironment(environment, null); }
    public static RenderEnvironment NewBasicEnvironment(SimulatedEnvironment environment, RhinoDoc doc)
    {
      var e = new BasicRenderEnvironment();
      e.Fields.Set("background-color", new Color4f(environment?.BackgroundColor ?? Color.Black));
      return e;
    }
    public virtual void SimulateEnvironment(ref SimulatedEnvironment simulation, bool isForDataOnly)
    {
      if (simulation == null) simulation = new SimulatedEnvironment();
      // Only the background colour is copied here, while RhinoCommon's simulation also fills in
      // the background image and projection.
      if (Fields.TryGetValue("background-color", out Color4f c)) simulation.BackgroundColor = c.AsSystemColor();
    }
    public SimulatedEnvironment SimulateEnvironment(bool isForDataOnly)
    {
      var s = new SimulatedEnvironment();
      SimulateEnvironment(ref s, isForDataOnly);
      return s;
    }
  }
}
