/*
 * Builds or splits a print colour setting: an optional incoming Print Colour value can be replaced
 * by one assembled from a colour source and a colour, and the result is output along with its
 * source and colour. VariableParameterMaintenance gives the Source input named choices for the
 * four plot colour sources, and SolveInstance checks the source before it writes any output.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Objects
{
  public class Component_ObjectPrintColor : ZuiComponent
  {
    /// <summary>
    /// The {0:D} format writes each ObjectPlotColorSource as its underlying integer, so the Source
    /// description shows the numbers a user enters into the integer input.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ObjectDraftingColor()
      {
        Name = "Print Colour",
        NickName = "Pc",
        Description = "Object Print Colour",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Source",
        NickName = "S",
        Description = "Colour Source:\r\n"
        + String.Format("{0:D}) By Layer\r\n", ObjectPlotColorSource.PlotColorFromLayer)
        + String.Format("{0:D}) By Object\r\n", ObjectPlotColorSource.PlotColorFromObject)
        + String.Format("{0:D}) By Display\r\n", ObjectPlotColorSource.PlotColorFromDisplay)
        + String.Format("{0:D}) By Parent", ObjectPlotColorSource.PlotColorFromParent),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour()
      {
        Name = "Colour",
        NickName = "C",
        Description = "Colour",
        Optional = true
      }, ParamRelevance.Primary)
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ObjectDraftingColor()
      {
        Name = "Print Colour",
        NickName = "Pc",
        Description = "Object Print Colour"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Source",
        NickName = "S",
        Description = "Colour Source:\r\n"
        + String.Format("{0:D}) By Layer\r\n", ObjectPlotColorSource.PlotColorFromLayer)
        + String.Format("{0:D}) By Object\r\n", ObjectPlotColorSource.PlotColorFromObject)
        + String.Format("{0:D}) By Display\r\n", ObjectPlotColorSource.PlotColorFromDisplay)
        + String.Format("{0:D}) By Parent", ObjectPlotColorSource.PlotColorFromParent)
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour()
      {
        Name = "Colour",
        NickName = "C",
        Description = "Colour"
      }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.tertiary | GH_Exposure.obscure;
      }
    }

    public override Guid ComponentGuid
    {
      get
      {
        return new Guid("{bb2047a6-209d-4313-9b94-26ad886b0ec2}");
      }
    }

    protected override Bitmap Icon
    {
      get
      {
        return BitmapExtension.LoadSVG("DraftingColorAttribute");
      }
    }

    public Component_ObjectPrintColor()
      : base("Print Colour", "Print Colour", "Object print colour attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectDraftingAttributes)
    {
    }

    protected override ParamDefinition[] Inputs
    {
      get
      {
        return inputs;
      }
    }

    protected override ParamDefinition[] Outputs
    {
      get
      {
        return outputs;
      }
    }

    /// <summary>
    /// Attaches names to the Source input so it offers the four sources by name. The input is found
    /// by its Name, and the method returns quietly if it is missing or not an integer parameter;
    /// clearing first stops repeated calls from adding the same names twice.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      int index = Params.IndexOfInputParam("Source");
      if (index < 0)
        return;
      Param_Integer inputParameter = Params.Input[index] as Param_Integer;
      if (inputParameter == null)
        return;
      inputParameter.ClearNamedValues();
      inputParameter.AddNamedValue("By Layer", (int) ObjectPlotColorSource.PlotColorFromLayer);
      inputParameter.AddNamedValue("By Object", (int) ObjectPlotColorSource.PlotColorFromObject);
      inputParameter.AddNamedValue("By Display", (int) ObjectPlotColorSource.PlotColorFromDisplay);
      inputParameter.AddNamedValue("By Parent", (int) ObjectPlotColorSource.PlotColorFromParent);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor draftingColor;
      if (!TryGetData(DA, inputs[index++].Param.Name, out draftingColor))
        return;

      ObjectPlotColorSource? source;
      TryGetData<ObjectPlotColorSource>(DA, inputs[index++].Param.Name, out source);

      Color? color;
      TryGetData<Color>(DA, inputs[index++].Param.Name, out color);

      // Any source or colour input discards the incoming Print Colour and builds a new value; a
      // missing source becomes By Object and a missing colour becomes default(Color). For example,
      // a red Colour input alone yields By Object with red, whatever Print Colour held.
      if (AnyHasValue(source, color))
      {
        draftingColor = (Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor) new Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor.Value(source.GetValueOrDefault(ObjectPlotColorSource.PlotColorFromObject), color.GetValueOrDefault());
      }

      // The check runs after construction, so an integer outside the enum, such as 99, triggers
      // the warning and returns before any output is written.
      if (source != null && !Enum.IsDefined(typeof(ObjectPlotColorSource), source.Value))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("'{0}' is not a valid drafting color source value", source));
        return;
      }

      // With no Print Colour and no source or colour nothing is written; otherwise the value, its
      // source and its colour go out in the outputs array's order.
      if (draftingColor != null)
      {
        index = 0;
        TrySetData(DA, outputs[index++].Param.Name, () => draftingColor);
        TrySetData(DA, outputs[index++].Param.Name, () => draftingColor.Source);
        TrySetData(DA, outputs[index++].Param.Name, () => draftingColor.Color);
      }
    }
  }
}
