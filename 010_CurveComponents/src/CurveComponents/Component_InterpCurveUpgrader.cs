/*
 * Replaces a placed Component_InterpCurve_OBSOLETE (the UpgradeFrom id) with a
 * Component_InterpCurve (the UpgradeTo id) and registers a knot style input on the result.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace CurveComponents
{
  public class Component_InterpCurveUpgrader : IGH_UpgradeObject
  {
    public DateTime Version => new DateTime(2012, 4, 2, 16, 0, 0);
    public Guid UpgradeFrom => new Guid("{F5EA9D41-F062-487e-8DBF-7666CA53FBCD}");
    public Guid UpgradeTo => new Guid("{2B2A4145-3DFF-41d4-A8DE-1EA9D29EEF33}");

    public IGH_DocumentObject Upgrade(IGH_DocumentObject target, GH_Document document)
    {
      var component = GH_UpgradeUtil.SwapComponents((IGH_Component)target, UpgradeTo);
      if (component == null) return null;

      var param = new Param_Integer { NickName = "K", Name = "KnotStyle", Description = "Knot spacing (0=uniform, 1=chord, 2=sqrtchord)" };
      // Persistent value 0 maps to uniform spacing in Component_InterpCurve, the only spacing the
      // component being replaced used.
      param.SetPersistentData(0);
      component.Params.RegisterInputParam(param);
      return component;
    }
  }
}
