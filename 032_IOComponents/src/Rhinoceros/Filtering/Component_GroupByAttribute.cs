/*
 * Groups model content by the value of a named attribute, outputting a data tree with one branch
 * per distinct value in sorted order and a list of those values in the same order. Before each
 * solve, the key parameter receives the runtime types of the incoming content. Content whose
 * attribute is a string sequence, or user text, can land in several groups. Null values are
 * grouped under Type.Missing and reported back as null.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Properties;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Param_ModelAttributeKey = Grasshopper.Rhinoceros.Params.Param_ModelAttributeKey;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_GroupByAttribute : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary;

    public override Guid ComponentGuid => new Guid("{709cb378-b1fa-4b92-aff4-8138831b0cdf}");

    protected override Bitmap Icon => BitmapExtension.LoadSVG("GroupByAttribute");

    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelContent() { Name = "Content", NickName = "C", Description = "The content to group", Access = GH_ParamAccess.list }),
      new ParamDefinition(new Param_ModelAttributeKey() { Name = "Key", NickName = "K", Description = "The key to use as a grouping criteria", BaseProperty = "UserText" }),
    };

    const string _Values_ = "Values";
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelContent() { Name = "Content", NickName = "C", Description = "Input content grouped by value", Access = GH_ParamAccess.tree }),
      new ParamDefinition(new Param_GenericObject () { Name = _Values_, NickName = _Values_[0] + "", Description = "The sorted list of values under key", Access = GH_ParamAccess.list, Hidden = true, DataMapping = GH_DataMapping.Graft }, ParamRelevance.Primary),
    };

    public Component_GroupByAttribute()
      : base("Group Content", "Group", "Group content by key", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {

    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void BeforeSolveInstance()
    {
      // BaseDataTypes is set before base.BeforeSolveInstance and is null when there is no incoming
      // content.
      if (Params.Input[1] is Param_ModelAttributeKey keyParameter)
      {
        var content = Params.Input[0].VolatileData.AllData(true).Cast<ModelContent>();
        keyParameter.BaseDataTypes = content.Any() ? content.Select(x => x.GetType()).ToArray() : null;
      }

      base.BeforeSolveInstance();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      if (!(Params.Input[1] is Param_ModelAttributeKey keyParameter))
        return;

      try
      {
        List<IGH_ModelContentData> data;
        if (!GetDataList(DA, inputs[i++].Param.Name, out data))
          return;

        GH_String key;
        if (!TryGetData(DA, inputs[i++].Param.Name, out key))
          return;

        if (data == null)
          return;

        if (key == null)
          return;

        // A SortedList yields Keys and Values in the same comparer order, so branch n of the
        // content tree lines up with value n of the values list.
        var sortedData = new SortedList<object, List<IGH_ModelContentData>>(StructuralObjectComparer.Instance);
        void AddToGroup(object v, IGH_ModelContentData c)
        {
          // SortedList does not accept null keys, so null is stored as Type.Missing instead.
          if (v == null)
            v = Type.Missing;
          List<IGH_ModelContentData> group;
          if (!sortedData.TryGetValue(v, out group))
            sortedData.Add(v, group = new List<IGH_ModelContentData>());
          group.Add(c);
        }

        // With no content or a blank key, the loop is skipped and both outputs are set from the
        // empty list.
        if (data.Count > 0 && !string.IsNullOrWhiteSpace(key.Value))
        {
          foreach (var c in data.TakeWhileIsNotEscapeKeyDown(this))
          {
            object propertyValue = null;
            // Null content skips the lookup, so it falls into the null (Type.Missing) group.
            if (c != null && !ReflectionExtensions.TryGetPropertyValue(key.Value, c, out propertyValue, false))
            {
              SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                string.Format("'{0}' is not defined on '{1}'", key.Value, c));
            }

            // A plain string is IEnumerable<char>, not IEnumerable<string>, so it becomes a single
            // key. A sequence such as ["A","B"] adds the item to both the "A" and "B" groups.
            if (propertyValue == null || propertyValue is IComparable || propertyValue is IStructuralComparable)
            {
              if (propertyValue is IEnumerable<string> enumerable)
              {
                foreach(var enumValue in enumerable)
                  AddToGroup(enumValue, c);
              }
              else
              {
                AddToGroup(propertyValue, c);
              }
            }
            else
            {
              // User text is grouped by its keys, not by its values.
              if (propertyValue is ModelUserText userText)
              {
                foreach(var userTextString in userText.Keys)
                  AddToGroup(userTextString, c);
              }
              else
              {
                // Values of any other type raise an error, the item is left out of every group,
                // and the loop moves on.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Can't group by '{key.Value}'.");
              }
            }
          }
        }

        var o = 0;
        TrySetDataTree(DA, outputs[o++].Param.Name, () => sortedData.Values);
        // Type.Missing is turned back into null, so the null group's value reads as null.
        TrySetDataList(DA, outputs[o++].Param.Name, () => sortedData.Keys.Select(x => x != Type.Missing ? x : null));
      }
      catch (Exception e)
      {
        // Any exception becomes an error message, and the outputs are not set.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
      }
    }
  }
}
