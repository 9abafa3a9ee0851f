/*
 * Grasshopper component that builds one spectral colour per solve from lists of peak wavelengths
 * and spreads, then outputs its GDI colour and its luminance polyline. BeforeSolveInstance empties
 * the stored colours, each SolveInstance appends one summed spectrum, and BakeGeometry draws every
 * stored spectrum into the Rhino document.
 */
using CurveComponents.Colours;
using Grasshopper.Kernel;
using System;
using System.Collections.Generic;
using Rhino.Geometry;
using Grasshopper.Kernel.Data;

namespace CurveComponents.ColourComponent
{
  public class SpectralColourComponent : GH_Component
  {
    /// <summary>
    /// Filled during a solution and read by BakeGeometry; clearing it before each solution keeps
    /// baked output to the latest run.
    /// </summary>
    private readonly List<SpectralColour> _colours = new List<SpectralColour>();

    public SpectralColourComponent()
      : base("Spectral", "Spec", "Spectral test", "Display", "Colour"){}

    protected override void RegisterInputParams(
      GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddIntegerParameter("Wavelength", "W", "Wavelength peak",
        GH_ParamAccess.list);
      pManager.AddIntegerParameter("Spread", "S", "Spread",
        GH_ParamAccess.list);
    }

    protected override void RegisterOutputParams(
      GH_Component.GH_OutputParamManager pManager)
    {
      pManager.AddColourParameter("Colour", "C", "Colour", GH_ParamAccess.item);
      pManager.AddCurveParameter("Curve", "C", "Curve", GH_ParamAccess.item);
    }

    protected override void BeforeSolveInstance()
    {
      _colours.Clear();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var data0 = new List<int>();
      var data1 = new List<int>();
      if (!DA.GetDataList(0, data0)) return;
      if (!DA.GetDataList(1, data1)) return;

      var col = new SpectralColour();
      // The shorter list repeats its last item, so three wavelengths and one spread give three
      // peaks that share that spread.
      for (int i = 0; i < Math.Max(data0.Count, data1.Count); i++)
      {
        int index0 = Math.Min(i, data0.Count - 1);
        int index1 = Math.Min(i, data1.Count - 1);

        // Each peak gets luminance 0.25 and is added into the running spectrum, which starts
        // all-zero.
        var c = new SpectralColour((Wavelength)data0[index0], data1[index1], 0.25);
        col += c;
      }
      _colours.Add(col);
      DA.SetData(0, col.ToGdiColor());
      DA.SetData(1, col.Curve());
    }

    public override void BakeGeometry(Rhino.RhinoDoc doc,
      Rhino.DocObjects.ObjectAttributes att, List<Guid> obj_ids)
    {
      foreach (var col in _colours)
      {
        col.AddToRhino(doc);
      }
      // Baking the spectra does not replace the base bake, which still runs afterwards.
      base.BakeGeometry(doc, att, obj_ids);
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.hidden; }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{C80A29C5-D1A0-4AA4-B3B6-31F039D443BE}"); }
    }
  }
}
