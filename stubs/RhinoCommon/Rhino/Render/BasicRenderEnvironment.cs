// Stand-in for the host's basic render environment.
using System;

namespace Rhino.Render
{
  /// <summary>
  /// CreateEmpty's blank copy keeps this instance's type id.
  /// </summary>
  sealed class BasicRenderEnvironment : RenderEnvironment
  {
    internal Guid m_type_id = ContentUuids.BasicEnvironmentType;
    public override Guid TypeId => m_type_id;
    public override string TypeName => "Basic Environment";
    internal override RenderContent CreateEmpty() { return new BasicRenderEnvironment { m_type_id = m_type_id }; }
  }
}
