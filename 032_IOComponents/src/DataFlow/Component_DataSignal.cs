/*
 * Gates a set of data streams behind a boolean signal. The first input, a Param_BooleanSignal,
 * reduces its incoming booleans to one value, and each further tree input is copied to the
 * matching output only when that value lets data through. While blocked, ClearData and
 * ExpireDownStreamObjects keep the previous outputs, so downstream consumers still see the last
 * passed data. A true signal takes two solutions: the first only sets ExpireNow, and
 * AfterSolveInstance then schedules an expiry in which the streams are cleared, copied and
 * propagated. Outputs mirror inputs index for index, with index 0 reporting a counter instead of a
 * stream.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

using IOComponents.Properties;

namespace IOComponents.DataFlow
{
  public class Component_DataSignal : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{CDEB9D41-399A-4447-BAEA-E520CA743E9F}");

    protected override Bitmap Icon
    {
      get
      {
        if (SignalParam?.VolatileData.IsEmpty == true)
          return Resources.DataSignal_24x24;

        if (SignalValue == true)
          return Resources.DataSignal_Green_24x24;

        return Resources.DataSignal_Red_24x24;
      }
    }



    private const string _Pass_ = "Pass";

    public Component_DataSignal() : base("Data Signal", "Signal",
      "Conditionally block data on its way through the document.", "Params", "Util")
    {
      Params.ParameterChanged += ParameterChanged;
    }

    private Param_BooleanSignal SignalParam
    {
      get
      {
        var index = Params.IndexOfInputParam(_Pass_);

        // The pass input is looked up by name, so this is null when it has been removed or
        // replaced by another parameter type.
        if (index < 0 || Params.Input[index] is not Param_BooleanSignal param)
          return null;

        return param;
      }
    }

    private Param_BooleanSignal.Expression SignalExpression => SignalParam?.BooleanExpression ?? Param_BooleanSignal.Expression.Passthrough;
    private bool? SignalValue => SignalParam?.VolatileValue;

    protected override ParamDefinition[] Inputs
    {
      get
      {
        // One definition more than the current inputs is offered so a stream can be added, clamped
        // to at least the pass input plus one stream and at most ten streams; e.g. three inputs
        // give four definitions.
        var count = Math.Min(Math.Max(2, Params.Input.Count + 1), 11);

        var inputs = new ParamDefinition[count];
        inputs[0] = new ParamDefinition(new Param_BooleanSignal
        {
          Name = _Pass_,
          NickName = _Pass_.Substring(0, 2),
          Description = "Whether or not data should pass",
          Access = GH_ParamAccess.item,
        }.SetDefaultValue(false));
        
        for (var index = 1; index < count; index++)
          inputs[index] = new ParamDefinition(new Param_GenericObject
          {
            Name = $"Stream {index - 1}",
            NickName = $"{index - 1}",
            Description = $"Stream {index - 1}",
            Optional = true,
            Access = GH_ParamAccess.tree,
          }, index == Params.Input.Count - 1 ? ParamRelevance.Occasional : ParamRelevance.Primary);

        return inputs;
      }
    }

    protected override ParamDefinition[] Outputs
    {
      get
      {
        // Outputs are sized to the inputs, not one beyond, because output i mirrors input i and
        // index 0 carries the counter.
        var count = Math.Min(Math.Max(1, Params.Input.Count), 11);

        var inputs = new ParamDefinition[count];
        inputs[0] = new ParamDefinition(new Param_Integer
        {
          Name = "Solutions",
          NickName = "So",
          Description = "Amount of skipped solutions",
          Access = GH_ParamAccess.item,
        });

        for (var index = 1; index < count; index++)
          inputs[index] = new ParamDefinition(new Param_GenericObject
          {
            Name = $"Stream {index - 1}",
            NickName = $"{index - 1}",
            MutableNickName = false,
            Description = $"Stream {index - 1}",
            Access = GH_ParamAccess.tree,
          }, ParamRelevance.Binding);

        return inputs;
      }
    }

    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // Creates any missing output for each stream input and copies its nickname, keeping both
      // sides aligned by index.
      for (var varIndex = 1; varIndex < Params.Input.Count; varIndex++)
      {
        if (CanInsertParameter(GH_ParameterSide.Output, varIndex))
        {
          var param = CreateParameter(GH_ParameterSide.Output, varIndex);
          if (Grasshopper.CentralSettings.CanvasFullNames)
            param.NickName = param.Name;

          Params.RegisterOutputParam(param, varIndex);
        }

        Params.Input[varIndex].Optional = Inputs[varIndex].Param.Optional;
        Params.Output[varIndex].NickName = Params.Input[varIndex].NickName;
      }

      // Walks backwards so unregistering does not shift the indexes still to be visited, removing
      // outputs left over after streams were deleted.
      for (var index = Params.Output.Count - 1; index >= Params.Input.Count; index--)
      {
        var param = Params.Output[index];
        Params.UnregisterOutputParameter(param);
      }
    }

    protected override void CanvasFullNamesChanged()
    {
      base.CanvasFullNamesChanged();

      for (var index = 1; index < Math.Min(Params.Input.Count, Params.Output.Count); index++)
        Params.Output[index].NickName = Params.Input[index].NickName;
    }

    private void ParameterChanged(object sender, GH_ParamServerEventArgs e)
    {
      if (e.ParameterSide == GH_ParameterSide.Output)
        return;

      if (e.OriginalArguments.Type == GH_ObjectEventType.NickName || e.OriginalArguments.Type == GH_ObjectEventType.NickNameAccepted)
        for (var index = 1; index < Math.Min(Params.Input.Count, Params.Output.Count); index++)
          Params.Output[index].NickName = Params.Input[index].NickName = Params.Input[index].NickName.Trim();
    }

    public override void ExpireSolution(bool recompute)
    {
      // The icon depends on the signal value, so its cache is dropped before each new solution.
      DestroyIconCache();
      base.ExpireSolution(recompute);
    }



    public override void ClearData()
    {
      // Only a pass clears outputs; otherwise messages are reset and the phase set to Blank so the
      // component re-solves while the last passed data stays on the outputs.
      if (SignalExpression == Param_BooleanSignal.Expression.Passthrough || ExpireNow)
      {
        base.ClearData();
        return;
      }

      ClearRuntimeMessages();
      Phase = GH_SolutionPhase.Blank;
    }

    protected override void ExpireDownStreamObjects()
    {
      if (SignalExpression == Param_BooleanSignal.Expression.Passthrough || ExpireNow)
      {
        base.ExpireDownStreamObjects();
        return;
      }

      // While blocked only the Solutions output is expired, so objects fed by the streams are not
      // recomputed.
      Params.Output[0].ExpireSolution(false);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      if (SignalExpression != Param_BooleanSignal.Expression.Block)
      {
        // Passthrough copies at once, and other modes copy only on the solution after one that set
        // ExpireNow; failing that, a true signal, or a null one with Skip Nulls off, sets
        // ExpireNow, while false leaves the outputs as they were.
        if (SignalExpression == Param_BooleanSignal.Expression.Passthrough || ExpireNow)
        {
          // Stream inputs start at index 1, so tree i is read from input i+1 and written to output
          // i+1.
          var count = Params.Input.Count - 1;

          var trees = new GH_Structure<IGH_Goo>[count];

          if (SignalParam.SkipNulls || SignalValue.HasValue)
            for (var index = 0; index < count; index++)
              DA.GetDataTree(index + 1, out trees[index]);
          else
          {
            // A null signal with Skip Nulls off empties every stream; one empty structure is
            // shared by all outputs.
            var structure = new GH_Structure<IGH_Goo>();
            for (var index = 0; index < count; index++)
              trees[index] = structure;
          }

          // Resetting here makes the counter read 0 on the passing solution; AfterSolveInstance
          // then raises it to 1, so the next blocked solution reports 1.
          Skipped = 0;
          ExpireNow = false;
          for (var index = 0; index < count; index++)
            DA.SetDataTree(index + 1, trees[index]);
        }
        else
          ExpireNow = SignalValue ?? !SignalParam.SkipNulls;
      }

      DA.SetData(0, Skipped);
    }

    private int Skipped;
    private bool ExpireNow;

    protected override void AfterSolveInstance()
    {
      base.AfterSolveInstance();

      Skipped++;

      // Expiring from a scheduled callback lets the current solution finish before the passing
      // solution starts.
      if (ExpireNow)
        OnPingDocument().ScheduleSolution(0, _ => ExpireSolution(false));
    }
  }
}
