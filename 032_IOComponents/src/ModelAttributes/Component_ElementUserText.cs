/*
 * Edits the user-text key/value collection of a model element in one of three modes: merge,
 * replace or remove. The chosen mode is kept in the Mode property. It is changed from the context
 * menu, saved and restored with the document, and shown as the component message before each
 * solve. SolveInstance works on a sorted copy of the element's user text and applies the mode to
 * it. It then rebuilds the content from the edited attributes and outputs the content together
 * with its current keys and values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;

namespace IOComponents.ModelAttributes
{
  /// <summary>
  /// When the keys or values inputs are given, the content output is a new object built from the
  /// edited attributes, and the input content is left as it was.
  /// </summary>
  public class Component_ElementUserText : ZuiComponent
  {
    //<Custom additional code>

    private UserTextMode Mode { get; set; } = UserTextMode.Merge;

    private enum UserTextMode
    {
      Merge = 1,
      Replace = 2,
      Remove = 3,
    }

    //</Custom additional code>

    private static readonly System.Drawing.Bitmap _icon24x24 = IOComponents.UIUtility.LoadSVG("UserText");

    /// <summary>
    /// Exposure setting for what tab the components will live on.
    /// </summary>
    public override Grasshopper.Kernel.GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.primary;

    /// <summary>
    /// Unique identity guid for icon buffer and deserialization routines.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{3da3fd40-b2fb-483c-8d1a-1b557eba66cd}");

    /// <summary>
    /// The 'small' icon used on canvas to represent this definition.
    /// </summary>
    protected override System.Drawing.Bitmap Icon => _icon24x24;

    /// <summary>
    /// Method can be overridden to attempt custom de-serialization of data stored in the document.
    /// </summary>
    /// <param name="reader">Provides access to a Reader object, capable of de-serializing data.</param>
    /// <returns>Return false if de-serialization failed.</returns>
    public override bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      var mode = 0;
      reader.TryGetInt32("UserTextMode", ref mode);
      // Reads the same key that Write stores, so the mode survives saving and reopening the
      // document.
      this.Mode = (UserTextMode)mode;

      return base.Read(reader);
    }

    /// <summary>
    /// Method can be overridden to attempt custom serialization of data that will be stored in the document.
    /// </summary>
    /// <param name="writer">Provides access to a Writer object, capable of serializing data.</param>
    /// <returns>Return false if serialization failed.</returns>
    public override bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      writer.SetInt32("UserTextMode", (int)this.Mode);

      return base.Write(writer);
    }

    /// <summary>
    /// Initializes a new instance of the component
    /// </summary>
    public Component_ElementUserText()
      : base("User Text", "UserTxt", "Modify the key/value pair text collection of a model element.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[3]
    {
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent
      {
        Name = "Content",
        NickName = "C",
        Description = "Model Content"
      }, ZuiComponent.ParamRelevance.Binding),
      new ZuiComponent.ParamDefinition(new Param_String
      {
        Name = "Keys",
        NickName = "K",
        Description = "Keys",
        Optional = true,
        Access = GH_ParamAccess.list
      }, ZuiComponent.ParamRelevance.Primary),
      new ZuiComponent.ParamDefinition(new Param_String
      {
        Name = "Values",
        NickName = "V",
        Description = "Values",
        Optional = true,
        Access = GH_ParamAccess.list
      }, ZuiComponent.ParamRelevance.Primary)
    };

    private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[3]
    {
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent
      {
        Name = "Content",
        NickName = "C",
        Description = "Model Content"
      }, ZuiComponent.ParamRelevance.Binding),
      new ZuiComponent.ParamDefinition(new Param_String
      {
        Name = "Keys",
        NickName = "K",
        Description = "Keys",
        Access = GH_ParamAccess.list
      }, ZuiComponent.ParamRelevance.Primary),
      new ZuiComponent.ParamDefinition(new Param_String
      {
        Name = "Values",
        NickName = "V",
        Description = "Values",
        Access = GH_ParamAccess.list
      }, ZuiComponent.ParamRelevance.Primary)
    };

    protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

    protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

    public override void AppendAdditionalMenuItems(System.Windows.Forms.ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);

      GH_DocumentObject.Menu_AppendSeparator(menu);

      // Each item is checked when it matches the current mode, so the menu shows the active
      // choice.
      GH_DocumentObject.Menu_AppendItem(menu, UserTextMode.Merge.ToString(), new EventHandler(this.AddModeClick), null, true, this.Mode == UserTextMode.Merge).ToolTipText = "When selected, the key/value pair(s) will be merged with the existing user text collection. If a key already exists in the collection, the value will be updated.";
      GH_DocumentObject.Menu_AppendItem(menu, UserTextMode.Replace.ToString(), new EventHandler(this.RemoveAllThenAddModeClick), null, true, this.Mode == UserTextMode.Replace).ToolTipText = "When selected, all existing user text items in the collection will be removed before setting the new key/value pair(s).";
      GH_DocumentObject.Menu_AppendItem(menu, UserTextMode.Remove.ToString(), new EventHandler(this.DeleteModeClick), null, true, this.Mode == UserTextMode.Remove).ToolTipText = "When selected, any key/value pair(s) matching the input key will be removed from the user text collection";
    }

    private void AddModeClick(object sender, EventArgs e)
    {
      // Picking the mode that is already active does nothing: no undo record is added and nothing
      // is recomputed.
      if (this.Mode == UserTextMode.Merge)
        return;

      // The undo record is made before Mode changes so that undo restores the previous mode.
      // ExpireSolution(true) then recomputes with the new one. The other two handlers follow the
      // same pattern.
      RecordUndoEvent("User Text Mode Merge");

      this.Mode = UserTextMode.Merge;
      this.ExpireSolution(true);
    }


    private void RemoveAllThenAddModeClick(object sender, EventArgs e)
    {
      if (this.Mode == UserTextMode.Replace)
        return;

      RecordUndoEvent("User Text Mode Set");

      this.Mode = UserTextMode.Replace;
      this.ExpireSolution(true);
    }

    private void DeleteModeClick(object sender, EventArgs e)
    {
      if (this.Mode == UserTextMode.Remove)
        return;

      RecordUndoEvent("User Text Mode Delete");

      this.Mode = UserTextMode.Remove;
      this.ExpireSolution(true);
    }

    protected override void BeforeSolveInstance()
    {
      base.BeforeSolveInstance();

      // Displays the active mode under the component on the canvas.
      this.Message = this.Mode.ToString();
    }

    protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
    {
      var inputIndex = 0;

      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out IGH_Goo goo)) return;
      var retrievedKeyValues = false;
      // The |= keeps retrievedKeyValues true if either list was obtained. When neither was
      // obtained, the content is output unchanged with its existing user text.
      retrievedKeyValues |= GetDataList(DA, inputs[inputIndex++].Param.Name, out string[] keys);
      retrievedKeyValues |= GetDataList(DA, inputs[inputIndex++].Param.Name, out string[] values);

      var modelComponent = goo as Grasshopper.Rhinoceros.ModelComponentContent;
      // Content other than a model component gets a warning and no outputs.
      if (modelComponent == null)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, goo.TypeName + " does not support User Text");
        return;
      }

      if (retrievedKeyValues)
      {
        var attributes = modelComponent?.ToAttributes();
        // With values but no keys, the user text is left as it is, but the content is still
        // rebuilt from its attributes below.
        if (keys != null)
        {
          // The entries are edited on a copy, which is stored back into the attributes below.
          var userText = new System.Collections.Generic.SortedList<string, string>();
          foreach (var item in attributes.UserText)
            userText[item.Key] = item.Value;

          // Remove mode ignores values. For example, existing {a:1, b:2} with keys [a] leaves
          // {b:2}, and keys that are not present are skipped without error.
          if (Mode == UserTextMode.Remove)
          {
            foreach (var key in keys)
              userText.Remove(key);
          }
          else if (values != null)
          {
            // Replace clears every existing entry before the pairs are applied, so only the new
            // pairs remain; with no values input, nothing is cleared.
            if (Mode == UserTextMode.Replace)
              userText.Clear();

            foreach (var kv in keys.ZipOrLast(values, (k, v) => (k, v)))
            {
              var key = kv.Item1;
              var value = kv.Item2;
              // Blank or whitespace keys are skipped. A null value deletes the key instead of
              // storing null, and a repeated key keeps the value from its last pair.
              if (!string.IsNullOrWhiteSpace(key))
              {
                if (value == null)
                  userText.Remove(key);
                else
                  userText[key] = value;
              }
            }
          }

          // The sorted copy replaces the whole collection, so entries come out in the SortedList's
          // key order.
          attributes.UserText = new Grasshopper.Rhinoceros.ModelUserText(userText);
        }

        // The content is rebuilt from the edited attributes so the outputs reflect the new user
        // text.
        modelComponent = Grasshopper.Rhinoceros.ModelContent.Cast(attributes) as Grasshopper.Rhinoceros.ModelComponentContent;
      }

      var outputIndex = 0;

      TrySetData(DA, outputs[outputIndex++].Param.Name, () => modelComponent);
      // UserText may be empty, and then the keys and values outputs receive nothing.
      TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => modelComponent?.UserText.Keys);
      TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => modelComponent?.UserText.Values);
    }
  }
}
