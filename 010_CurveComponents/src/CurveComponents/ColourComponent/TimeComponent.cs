/*
 * Grasshopper component with no inputs that outputs the current local year, month, day, hour,
 * minute and second, and keeps refreshing itself. Each solve records the time it read and asks the
 * document to call back after 250 ms. The callback keeps rescheduling itself until at least one
 * second has passed since that recorded time, and only then expires the component so a fresh solve
 * runs. _lastTime is the state shared between the solve and the callback.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;

namespace CurveComponents.ColourComponent
{
  public class TimeComponent : GH_Component
  {
    private DateTime _lastTime = DateTime.MinValue;
    public TimeComponent()
      : base("Realtime", "RealTime",
      "Provides realtime data representing date and time values", 
      "Maths", "Time")
    {
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.hidden; }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{F47764E5-B8C5-4556-9A8C-89CED7005E72}"); }
    }

    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      //No inputs required.
    }

    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.AddIntegerParameter("Year", "Y", "Year number", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Month", "M", "Month of year", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Day", "D", "Day of month", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Hour", "H", "Hour", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Minute", "M", "Minute", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Second", "S", "Second", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Stored so ScheduleCallback can measure the time elapsed since this solve.
      _lastTime = DateTime.Now;
      DA.SetData(0, _lastTime.Year);
      DA.SetData(1, _lastTime.Month);
      DA.SetData(2, _lastTime.Day);
      DA.SetData(3, _lastTime.Hour);
      DA.SetData(4, _lastTime.Minute);
      DA.SetData(5, _lastTime.Second);

      var doc = OnPingDocument();
      // Without a document nothing is scheduled, so the outputs stop updating.
      if (doc != null)
        doc.ScheduleSolution(250, ScheduleCallback);
    }

    void ScheduleCallback(Grasshopper.Kernel.GH_Document document)
    {
      var now = DateTime.Now;
      // Example: a solve at 12:00:00.100 and a callback at 12:00:00.350 is under a second apart,
      // so it reschedules; the callback around 12:00:01.100 passes the check.
      if ((now - _lastTime).TotalSeconds < 1.0) { document.ScheduleSolution(250, ScheduleCallback); return; }

      // Passing false marks the component expired without recomputing here; the scheduled solution
      // recomputes it.
      ExpireSolution(false);
    }

    /// <summary>
    /// Copies into a new tree, under their original paths, the branches whose path p passes
    /// p.IsAncestor against the path built from pathStart; the generation gap it reports is
    /// ignored.
    /// </summary>
    private Grasshopper.DataTree<object> GetBranches(
  Grasshopper.DataTree<object> data, params int[] pathStart)
    {
      var gp = new Grasshopper.Kernel.Data.GH_Path(pathStart);
      var all = new Grasshopper.DataTree<object>();
      for (int i = 0; i < data.BranchCount; i++)
      {
        var p = data.Path(i);
        var b = data.Branch(i);
        int f = 0;
        if (p.IsAncestor(gp, ref f))
        {
          all.AddRange(b, p);
        }
      }
      return all;
    }
  }
}
