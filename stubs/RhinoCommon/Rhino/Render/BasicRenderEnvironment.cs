// Stand-in for the host's basic render environment.
using System;

namespace Rhino.Render
{
  sealed class BasicRenderEnvironment : RenderEnvironment
  {
    public override Guid TypeId => new Guid("ba51ce00-ba51-ce00-ba51-ce00ba51ce01");
    public override string TypeName => "Basic Environment";
    internal override RenderContent CreateEmpty() { return new BasicRenderEnvironment(); }
  }
}
