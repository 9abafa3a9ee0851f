/*
 * Creates a field holding one spin force, defined by a plane, a strength at the disc centre, a
 * radius unit and a decay, with optional box bounds. The defaults are the world XY plane, strength
 * 1, radius 5 and decay 2, so only the bounds can be left unconnected without changing the
 * defaults.
 */
using System;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino.Display;
using Rhino.Collections;

namespace FieldComponents
{
  public class CreateSpinForce : GH_Component
  {
    public CreateSpinForce()
      : base("Spin Force", "FSpin", "Create a field due to a spin force", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_SpinForce_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.primary | GH_Exposure.obscure; } }
    public override Guid ComponentGuid { get { return new Guid("{4B59E893-D4EE-4e31-AE24-A489611D1088}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddPlaneParameter("Plane", "P", "Center and orientation of spin disc", GH_ParamAccess.item, Plane.WorldXY);
      pManager.AddNumberParameter("Strength", "S", "Strength of spin force at center of disc", GH_ParamAccess.item, 1);
      pManager.AddNumberParameter("Radius", "R", "Radius unit of spin disc", GH_ParamAccess.item, 5);
      pManager.AddNumberParameter("Decay", "D", "Decay of spin force", GH_ParamAccess.item, 2);

      pManager.AddBoxParameter("Bounds", "B", "Optional bounds for the field", GH_ParamAccess.item);
      
      // Hides the viewport preview of the plane input.
      pManager.HideParameter(0);
      pManager[4].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field due to vector force", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Plane plane = Plane.Unset;     
      double radius = 0, decay = 0, strength = 0;
      Box bounds = Box.Unset;
      
      if (!DA.GetData(0, ref plane)) return;
      if (!DA.GetData(1, ref strength)) return;
      if (!DA.GetData(2, ref radius)) return;
      if (!DA.GetData(3, ref decay)) return;
      DA.GetData(4, ref bounds);
      
      // Only the plane is checked for validity; strength, radius and decay are passed to the spin
      // force exactly as read.
      if (!plane.IsValid) return;

      // The values are copied onto a new GH_SpinForce, which becomes the only element of the
      // output field.
      var comp = new GH_SpinForce();
      comp.Plane = plane;
      comp.Radius = radius;
      comp.Strength = strength;
      comp.Decay = decay;
      // A valid box turns limiting on; a missing bounds input leaves Box.Unset, which is not
      // valid, so the force is then unlimited.
      if(bounds.IsValid)
      {
        comp.IsLimited = true;
        comp.Limits = bounds;
      }

      var output = new GH_Field();
      output.Elements.Add(comp);

      DA.SetData(0, output);
    }
  }
}
