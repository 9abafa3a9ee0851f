// Stand-in for the host's basic (custom) render material.
using System;

namespace Rhino.Render
{
  sealed class BasicRenderMaterial : RenderMaterial
  {
    public override Guid TypeId => PlasticMaterialGuid;
    public override string TypeName => "Custom";
    internal override RenderContent CreateEmpty() { return new BasicRenderMaterial(); }
  }
}
