// Stand-in for the host's basic (custom) render material.
using System;

namespace Rhino.Render
{
  sealed class BasicRenderMaterial : RenderMaterial
  {
    internal Guid m_type_id = ContentUuids.BasicMaterialType;
    public override Guid TypeId => m_type_id;
    public override string TypeName => "Custom";
    internal override RenderContent CreateEmpty() { return new BasicRenderMaterial { m_type_id = m_type_id }; }
  }
}
