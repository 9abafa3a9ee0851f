/*
 * Holds data streams back until a boolean signal lets them through, and reports how many solutions
 * were skipped in between. A solution whose signals contain any true value sets ExpireNow and
 * schedules an immediate follow-up solution, which copies every stream input to its paired output
 * and resets the skip counter. While ExpireNow is false, ClearData keeps the previous outputs and
 * only the Solution output is expired downstream, so stream consumers are not recomputed. Inputs
 * and outputs are kept equal in count: Signal pairs with Solution, and each stream input pairs
 * with the output at the same index.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Content
{
  internal class Component_DataSignal : ZuiComponent
  {
    private const string _Signal_ = "Signal";

    private bool ExpireNow;
    private bool Recompute;
    /// <summary>
    /// Solutions counted since the last pass; it rises after every solve and is reported negated.
    /// </summary>
    private int Skipped;

    public override GH_Exposure Exposure => GH_Exposure.hidden;

    public override Guid ComponentGuid => new Guid("{CDEB9D41-399A-4447-BAEA-E520CA743E9F}");

    protected override Bitmap Icon => CurrentAction is bool action ? (action ? Resources.DataSignal_Green_24x24 : Resources.DataSignal_Red_24x24) : Resources.DataSignal_24x24;

    public Component_DataSignal() : base("Data Signal", "Signal", "Conditionally delay data on its way through the document.", "Params", "Util")
    {
      Params.ParameterChanged += new GH_ComponentParamServer.ParameterChangedEventHandler(ParameterChanged);
    }

    #region ZUI

    /// <summary>
    /// Null outside a document or when no non-null signal exists, otherwise the OR of all signal
    /// values; the icon is green, red or neutral from it.
    /// </summary>
    private bool? CurrentAction
    {
      get
      {
        bool? action = null;

        if (OnPingDocument() != null)
        {
          var index = Params.IndexOfInputParam(_Signal_);
          if (index >= 0 && Params.Input[index] is Param_Boolean signal)
          {
            foreach (var goo in signal.VolatileData.AllData(true).Cast<GH_Boolean>())
            {
              if (goo != null) action = action == null ? (bool?)goo.Value : action.Value || goo.Value;
            }
          }
        }

        return action;
      }
    }

    protected override ParamDefinition[] Inputs
    {
      get
      {
        // Offers one slot more than exist, from 2 to 11 in total; with 3 inputs (Signal and two
        // streams) it yields four definitions, adding Stream 2.
        var count = Math.Min(Math.Max(2, Params.Input.Count + 1), 11);
        var input = new ParamDefinition[count];

        input[0] = new ParamDefinition(new Param_Boolean()
        {
          Name = _Signal_,
          NickName = _Signal_.Substring(0, 2),
          Description = "Whether or not Data should pass",

          Optional = true,
          Access = GH_ParamAccess.list,
        });

        // The definition at index i is named Stream i - 1; the last existing input gets Occasional
        // relevance and the rest Primary.
        for (int i = 1; i < count; i++)
          input[i] = new ParamDefinition(new Param_GenericObject
          {
            Name = $"Stream {(i - 1)}",
            NickName = $"{(i - 1)}",
            Description = $"Stream {(i - 1)}",

            Optional = true,
            Access = GH_ParamAccess.list,
          }, relevance: i == Params.Input.Count - 1 ? ParamRelevance.Occasional : ParamRelevance.Primary);

        return input;
      }
    }
    protected override ParamDefinition[] Outputs
    {
      get
      {
        // Output count equals the input count, capped at 11, so each stream output sits at the
        // same index as its input.
        var count = Math.Min(Math.Max(1, Params.Input.Count), 11);
        var output = new ParamDefinition[count];

        output[0] = new ParamDefinition(new Param_Integer()
        {
          Name = "Solution",
          NickName = "So",
          Description = "Amount of skipped solutions",

          Access = GH_ParamAccess.item,
        });

        for (int i = 1; i < count; i++)
          output[i] = new ParamDefinition(new Param_GenericObject
          {
            Name = $"Stream {(i - 1)}",
            NickName = $"{(i - 1)}",
            MutableNickName = false,
            Description = $"Stream {(i - 1)}",

            Access = GH_ParamAccess.list,
          }, relevance: ParamRelevance.Binding);

        return output;
      }
    }

    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // 1.) Ensure enough Outputs
      for (int i = 0; i < Params.Input.Count; i++)
      {
        // An output is inserted at an input's index only where insertion is allowed, and the
        // full-names setting decides its nickname.
        if (!CanInsertParameter(GH_ParameterSide.Output, i))
          continue;

        var param = CreateParameter(GH_ParameterSide.Output, i);
        if (Grasshopper.CentralSettings.CanvasFullNames)
          param.NickName = param.Name;

        Params.RegisterOutputParam(param, i);
      }

      // 2.) Ensure not too many Outputs
      for (int i = Params.Output.Count - 1; i >= Params.Input.Count; i--)
      {
        // Removing from the end keeps lower indices valid while surplus outputs are dropped.
        var param = Params.Output[i];
        Params.UnregisterOutputParameter(param);
      }
    }

    protected override void CanvasFullNamesChanged()
    {
      base.CanvasFullNamesChanged();

      // Index 0 is skipped because Signal and Solution keep their own names.
      for (int i = 1; i < Math.Min(Params.Input.Count, Params.Output.Count); i++)
        Params.Output[i].NickName = Params.Input[i].NickName;
    }
    #endregion

    private void ParameterChanged(object sender, GH_ParamServerEventArgs e)
    {
      // Only input nickname edits are mirrored, trimmed, onto the outputs, whose nicknames are not
      // editable.
      if (e.ParameterSide == GH_ParameterSide.Output) return;

      if (e.OriginalArguments.Type == GH_ObjectEventType.NickName || e.OriginalArguments.Type == GH_ObjectEventType.NickNameAccepted)
      {
        for (int i = 1; i < Math.Min(Params.Input.Count, Params.Output.Count); i++)
          Params.Output[i].NickName = Params.Input[i].NickName = Params.Input[i].NickName.Trim();
      }
    }

    public override void ExpireSolution(bool recompute)
    {
      Recompute = false;
      base.ExpireSolution(recompute);
    }
    protected override void BeforeSolveInstance()
    {
      base.BeforeSolveInstance();
      // Clears the cached icon so it is redrawn for the new signal values.
      DestroyIconCache();
    }
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Passing solve: the tree of input i + 1 goes unchanged to output i + 1, skipping the Signal
      // and Solution slots.
      if (Recompute || ExpireNow)
      {
        var count = Params.Input.Count - 1;

        var trees = new GH_Structure<IGH_Goo>[count];
        for (int i = 0; i < count; i++)
          DA.GetDataTree(i + 1, out trees[i]);

        // Resetting ExpireNow puts the next solution back into blocking mode.
        Skipped = 0;
        ExpireNow = false;

        for (int i = 0; i < count; i++)
          DA.SetDataTree(i + 1, trees[i]);
      }
      else
      {
        // Blocking solve: any true value in the signal tree, with null items ignored, arms a pass
        // for the next solution.
        DA.GetDataTree(0, out GH_Structure<GH_Boolean> signals);
        ExpireNow = signals.AllData(true).OfType<GH_Boolean>().Any(x => x.Value);
      }

      // Reported negated: after a pass Skipped is 1, so the next two blocked solutions output -1
      // and -2, and a pass outputs 0.
      DA.SetData(0, -Skipped);
    }
    protected override void AfterSolveInstance()
    {
      base.AfterSolveInstance();
      Recompute = false;

      Skipped += 1;
      // The follow-up is scheduled with no delay and its callback expires this component while
      // ExpireNow is still true, so ClearData and downstream expiry take the full path.
      if (ExpireNow)
      {
        OnPingDocument().ScheduleSolution(0, new GH_Document.GH_ScheduleDelegate(x => ExpireSolution(false)));
      }
    }
    protected override void ExpireDownStreamObjects()
    {
      // While blocked, only the Solution output is expired, so stream consumers keep their data.
      if (Recompute || ExpireNow)
        base.ExpireDownStreamObjects();
      else Params.Output[0].ExpireSolution(false);
    }

    public override void ClearData()
    {
      // While blocked, outputs keep their data; only messages and the phase are reset so the
      // component still solves.
      if (Recompute || ExpireNow)
        base.ClearData();
      else
      {
        this.ClearRuntimeMessages();
        Phase = GH_SolutionPhase.Blank;
      }
    }
  }
}
