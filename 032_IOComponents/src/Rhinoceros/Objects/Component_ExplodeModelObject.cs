/*
 * Explodes one model object into a list of model objects and sends that list to the single output.
 * The Recursive flag is passed to ModelObject.Explode. It is toggled from the context menu, saved
 * and loaded under the "Recursive" key, and shown as the component message before each solve. When
 * exploding yields nothing, a warning is raised only if the input object can report why it is
 * invalid.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using GH_IO.Serialization;
using IOComponents.Properties;
using System.Drawing;

namespace IOComponents.Rhinoceros.Objects
{
  public class Component_ExplodeModelObject : ZuiComponent
  {
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Object",
        NickName = "O",
        Description = "Model object to explode",
      }),
    };
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Objects",
        NickName = "O",
        Description = "Exploded model objects",
        Access = GH_ParamAccess.list,
      }),
    };
    public override GH_Exposure Exposure => GH_Exposure.secondary;
    public override Guid ComponentGuid => new Guid("{f0574152-cab4-49e4-8b48-f02326970625}");
    protected override Bitmap Icon => BitmapExtension.LoadSVG("ExplodeBlockInstance");
    public Component_ExplodeModelObject() : base("Explode Object", "Explode", "Explode Object", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory) { }
    /// <summary>
    /// Read by BeforeSolveInstance for the message and by SolveInstance as the argument to Explode,
    /// so both stay in step on every solve.
    /// </summary>
    public bool Recursive
    {
      get;
      set;
    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;
    protected override void BeforeSolveInstance()
    {
      base.BeforeSolveInstance();
      if(Recursive)
        Message = "Recursive";
      else
        Message = string.Empty;
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // A failed read or a null object ends the solve without setting the output.
      if(!TryGetData(DA, inputs[index++].Param.Name, out ModelObject modelObject) || modelObject is null)
        return;

      // A null result from Explode is treated as an empty array, so the output always receives a
      // list, possibly empty.
      var objects = (modelObject.Explode(Recursive) ?? Array.Empty<ModelObject>()).ToList();
      if(objects.Count == 0)
      {
        string reason = ((Grasshopper.Kernel.Types.IGH_Goo)modelObject).IsValidWhyNot;
        // An empty result from an object whose IsValidWhyNot is null or empty is silent; only a
        // non-empty reason produces the warning, located by the input's target path with its item
        // index appended.
        if(!(reason is null) && reason != string.Empty)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
            $"Failed to explode object at {{{DA.ParameterTargetPath(0).AppendElement(DA.ParameterTargetIndex(0))}}}\r\nInvalid {reason.Trim(' ', '\r', '\n')}");
        }
      }

      index = 0;
      TrySetDataList(DA, outputs[index++].Param.Name, () => objects);
    }

    public override void AppendAdditionalMenuItems(System.Windows.Forms.ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);
      GH_DocumentObject.Menu_AppendSeparator(menu);
      GH_DocumentObject.Menu_AppendItem(
        menu,
        "Recursive",
        new EventHandler(RecursiveModeClick),
        null,
        true,
        Recursive
      ).ToolTipText = "Explode an object recursively until actual geometry is found.";
    }

    private void RecursiveModeClick(object sender, EventArgs e)
    {
      // The undo record is taken before the flip so undo restores the previous mode;
      // ExpireSolution(true) then recomputes with the new mode.
      RecordUndoEvent("Recursive mode Changed");
      Recursive = !Recursive;
      ExpireSolution(true);
    }
    public override bool Read(GH_IReader reader)
    {
      bool recursive = false;
      // When the key is absent, Recursive keeps its current value instead of being forced to
      // false.
      if(reader.TryGetBoolean("Recursive", ref recursive))
        Recursive = recursive;

      return base.Read(reader);
    }
    public override bool Write(GH_IWriter writer)
    {
      writer.SetBoolean("Recursive", Recursive);
      return base.Write(writer);
    }
  }
}
