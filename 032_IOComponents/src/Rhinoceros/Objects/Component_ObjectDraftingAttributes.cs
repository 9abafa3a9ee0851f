/*
 * Builds or edits a set of object drafting attributes: an optional incoming Drafting value becomes
 * an attributes record, then each of linetype, linetype scale, print colour, print width and draw
 * order that has an input value overwrites the matching field. The record and each of its fields
 * go to outputs that mirror the inputs one for one. SolveInstance walks the static inputs and
 * outputs arrays by a running index, so the array order and the order of reads and writes must
 * stay in step.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;

namespace IOComponents.Rhinoceros.Objects
{
  public class Component_ObjectDraftingAttributes : ZuiComponent
  {
    /// <summary>
    /// Entries are read in this order by SolveInstance, each one looked up by its Name, so moving
    /// an entry without also moving the matching read feeds a value into the wrong variable. Every
    /// input is optional, so the component can build attributes from nothing.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ObjectDrafting()
      {
        Name = "Drafting",
        NickName = "Dr",
        Description = "Object Drafting Attributes",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ObjectDraftingLinetype()
      {
        Name = "Linetype",
        NickName = "L",
        Description = "Object Linetype",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number()
      {
        Name = "Linetype Scale",
        NickName = "S",
        Description = "Object Linetype Scale",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new  Param_ObjectDraftingColor()
      {
        Name = "Print Colour",
        NickName = "Pc",
        Description = "Object Print Colour",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ObjectDraftingLineWidth()
      {
        Name = "Print Width",
        NickName = "Pw",
        Description = "Object Print Width",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Integer()
      {
        Name = "Draw Order",
        NickName = "Do",
        Description = "Object Draw order",
        Optional = true
      }, ParamRelevance.Secondary)
    };

    /// <summary>
    /// Outputs mirror the inputs in kind and order, and the six writes at the end of SolveInstance
    /// depend on this exact sequence.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ObjectDrafting()
      {
        Name = "Drafting",
        NickName = "Dr",
        Description = "Object Drafting Attributes"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ObjectDraftingLinetype()
      {
        Name = "Linetype",
        NickName = "L",
        Description = "Object Linetype"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number()
      {
        Name = "Linetype Scale",
        NickName = "S",
        Description = "Object Linetype Scale"
      }, ParamRelevance.Primary),
      new ParamDefinition(new  Param_ObjectDraftingColor()
      {
        Name = "Print Colour",
        NickName = "Pc",
        Description = "Object Print Colour"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ObjectDraftingLineWidth()
      {
        Name = "Print Width",
        NickName = "Pw",
        Description = "Object Print Width"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Integer()
      {
        Name = "Draw Order",
        NickName = "Do",
        Description = "Object Draw order"
      }, ParamRelevance.Secondary)
    };

    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.tertiary;
      }
    }

    /// <summary>
    /// Grasshopper matches saved components to this class by this GUID, so it must stay the same.
    /// </summary>
    public override Guid ComponentGuid
    {
      get
      {
        return new Guid("{3ec83758-5dcf-4f26-9400-f8232f471b88}");
      }
    }

    protected override Bitmap Icon
    {
      get
      {
        return BitmapExtension.LoadSVG("DraftingAttribute");
      }
    }

    public Component_ObjectDraftingAttributes()
      : base("Drafting Attributes", "Drafting", "Object drafting attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectDraftingAttributes)
    {
    }

    protected override ZuiComponent.ParamDefinition[] Inputs
    {
      get
      {
        return Component_ObjectDraftingAttributes.inputs;
      }
    }

    protected override ZuiComponent.ParamDefinition[] Outputs
    {
      get
      {
        return Component_ObjectDraftingAttributes.outputs;
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // inputIndex advances once per read, stepping through the six inputs in array order.
      int inputIndex = 0;
      Grasshopper.Rhinoceros.Drafting.ObjectDrafting drafting;
      // Only a failed read of the Drafting input ends the solve early; the other five reads ignore
      // their result, and the checks further down treat a null or empty value as no override.
      if (!this.TryGetData<Grasshopper.Rhinoceros.Drafting.ObjectDrafting>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out drafting))
        return;
      Grasshopper.Rhinoceros.Drafting.ObjectDraftingLinetype linetype;
      this.TryGetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingLinetype>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out linetype);
      double? lineScale;
      this.TryGetData<double>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out lineScale);
      Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor inColor;
      this.TryGetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out inColor);
      Grasshopper.Rhinoceros.Drafting.ObjectDraftingLineWidth inLineWidth;
      this.TryGetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingLineWidth>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out inLineWidth);
      int? inOrder;
      this.TryGetData<int>(DA, Component_ObjectDraftingAttributes.inputs[inputIndex++].Param.Name, out inOrder);
      // The starting record is the incoming drafting's attributes when one arrived, otherwise a
      // fresh record whose fields are filled only by the overrides below.
      Grasshopper.Rhinoceros.Drafting.ObjectDrafting.Attributes attributes = drafting != null ? drafting.ToAttributes() : new Grasshopper.Rhinoceros.Drafting.ObjectDrafting.Attributes();
      // Each override replaces only its own field, so a field with no input keeps what the
      // Drafting input carried. For example, a Drafting with draw order 3 plus a Draw Order input
      // of 5 gives Order 5, while no Draw Order input leaves it at 3. The drafting objects are
      // turned into their Value structs by explicit conversion to fit the nullable fields.
      if (inColor != null)
        attributes.Color = new Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor.Value?((Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor.Value) inColor);
      if (inLineWidth != null)
        attributes.LineWidth = new Grasshopper.Rhinoceros.Drafting.ObjectDraftingLineWidth.Value?((Grasshopper.Rhinoceros.Drafting.ObjectDraftingLineWidth.Value) inLineWidth);
      if (linetype != null)
        attributes.Linetype = new Grasshopper.Rhinoceros.Drafting.ObjectDraftingLinetype.Value?((Grasshopper.Rhinoceros.Drafting.ObjectDraftingLinetype.Value) linetype);
      if (lineScale.HasValue)
        attributes.LineScale = lineScale;
      if (inOrder.HasValue)
        attributes.Order = inOrder;
      // Writes follow the outputs array: the whole record first, then each field as the record now
      // holds it, including fields taken over unchanged from the Drafting input.
      int outputIndex = 0;
      this.TrySetData<Grasshopper.Rhinoceros.Drafting.ObjectDrafting.Attributes>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes);
      this.TrySetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingLinetype.Value?>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes.Linetype);
      this.TrySetData<double?>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes.LineScale);
      this.TrySetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingColor.Value?>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes.Color);
      this.TrySetData<Grasshopper.Rhinoceros.Drafting.ObjectDraftingLineWidth.Value?>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes.LineWidth);
      this.TrySetData<int?>(DA, Component_ObjectDraftingAttributes.outputs[outputIndex++].Param.Name, () => attributes.Order);
    }
  }
}
