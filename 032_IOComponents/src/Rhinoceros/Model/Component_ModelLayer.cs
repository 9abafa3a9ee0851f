/*
 * Builds or edits a model layer. An existing Layer input, or a fresh attribute set when none is
 * given, is converted to attributes; each supplied property input overrides one attribute, and the
 * set is turned back into a layer. Inputs and outputs are addressed by name through index counters
 * that walk the inputs and outputs arrays, so the arrays' order decides what each step reads or
 * writes. Only failed reads of Layer or Name stop the solve; failed reads of the other properties
 * are ignored. Each layer property then goes to its matching output.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Model
{
  public class Component_ModelLayer : ZuiComponent
  {
    #region properties
    // ID
    public override System.Guid ComponentGuid => new System.Guid("{b4610792-5911-4b2e-b564-724d9b5b1494}");

    // Exposure
    public override GH_Exposure Exposure => GH_Exposure.primary;

    // Icon
    protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.LayerAttributes_24x24;
    #endregion


    #region ZUI
    public Component_ModelLayer()
      : base("Model Layer", "Layer", "Model Layer", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
    { }

    /// <summary>
    /// Layer and Name come first because they are the two reads that can stop the solve; the other
    /// eight follow the order of the reads in SolveInstance, and the outputs list mirrors this one.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Model Layer definition", Optional = true }),
      new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Layer name", Optional = true }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean () { Name = "Hidden", NickName = "H", Description = "Hidden", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean () { Name = "Locked", NickName = "Lc", Description = "Locked", Optional = true }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Colour () { Name = "Display Colour", NickName = "Dc", Description = "Display Colour", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "Layer Material", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLinetype() { Name = "Linetype", NickName = "Lt", Description = "Linetype", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour () { Name = "Print Colour", NickName = "Pc", Description = "Layer Print Colour", Optional = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelLineWidth() { Name = "Print Width", NickName = "Pw", Description = "Layer Print Width", Optional = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelSectionStyle() { Name = "Section Style", NickName = "Ss", Description = "Section Style", Optional = true }, ParamRelevance.Primary),
    };
    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Model Layer definition" }),
      new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Layer name" }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean () { Name = "Hidden", NickName = "H", Description = "Hidden" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean () { Name = "Locked", NickName = "Lc", Description = "Locked" }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Colour () { Name = "Display Colour", NickName = "Dc", Description = "Display Colour" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "Layer Material" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLinetype() { Name = "Linetype", NickName = "Lt", Description = "Linetype" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour () { Name = "Print Colour", NickName = "Pc", Description = "Layer Print Colour" }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelLineWidth() { Name = "Print Width", NickName = "Pw", Description = "Layer Print Width" }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelSectionStyle() { Name = "Section Style", NickName = "Ss", Description = "Section Style" }, ParamRelevance.Primary),
    };
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      #region input
      // Access
      Int32 iAccess = 0;

      // A false result from either of these two reads ends the solve before any output is set.
      if(!TryGetData<ModelLayer>(DA, inputs[iAccess++].Param.Name, out var element)) { return; }
      if(!TryGetData<string>(DA, inputs[iAccess++].Param.Name, out var name)) { return; }

      // These results are not checked, so a missing value leaves the variable empty and the
      // matching attribute untouched.
      TryGetData(DA, inputs[iAccess++].Param.Name, out bool? hidden);
      TryGetData(DA, inputs[iAccess++].Param.Name, out bool? locked);

      TryGetData(DA, inputs[iAccess++].Param.Name, out Color? color);

      TryGetData(DA, inputs[iAccess++].Param.Name, out ModelRenderMaterial material);
      TryGetData(DA, inputs[iAccess++].Param.Name, out ModelLinetype linetype);

      TryGetData(DA, inputs[iAccess++].Param.Name, out Color? printColor);
      TryGetData(DA, inputs[iAccess++].Param.Name, out double? printWidth);

      TryGetData(DA, inputs[iAccess++].Param.Name, out ModelSectionStyle sectionStyle);
      #endregion


      #region Logic
      // This compares references across unrelated types, so it is false only when both Layer and
      // Name are null. With Layer null and Name "Walls", valid is true; with both unset, valid is
      // false.
      var  valid = (object) element != name;

      if (AnyHasValue(name, hidden, locked, color, material, linetype, printColor, printWidth, sectionStyle))
      {
        // The remark does not stop the solve: a nameless layer is still built from fresh
        // attributes, but its Layer output is withheld below.
        if (!valid) { AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Assign a 'Name' to create a new layer,\r\nor use the 'Layer' input to modify an existing one."); }
        // An invalid name returns before any output is set, so every output stays empty.
        if (name != null && !ModelComponent.IsValidComponentName(name)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{name}' is not a valid layer name."); return; }

        // Starting from the existing layer's attributes means every property not wired in is
        // carried over unchanged.
        var attributes = element?.ToAttributes() ?? new ModelLayer.Attributes();
        if (name != null) { attributes.Name = name; }
        // Nullable inputs apply only when they hold a value. Wiring only Locked = true to an
        // existing layer changes that flag and copies every other attribute as it was.
        if (hidden.HasValue) { attributes.Hidden = hidden; }
        if(locked.HasValue) { attributes.Locked = locked; }
        if (color.HasValue) { attributes.DisplayColor = color; }
        if (material != null) { attributes.Material = material; }
        if (linetype != null) { attributes.Linetype = linetype; }
        if (printColor.HasValue) { attributes.DraftingColor = printColor; }
        if (printWidth.HasValue) { attributes.LineWeight = printWidth; }
        if (sectionStyle != null) { attributes.SectionStyle = sectionStyle; }

        // The as cast yields null when the result is not a ModelLayer, and then no output is set.
        element = attributes.ToModelData() as ModelLayer;
      }
      #endregion


      #region Output
      if (element != null)
      {
        Int32 iOutput = 0;
        
        // When neither Layer nor Name was given, the layer itself is not output, even though a
        // layer was built from the property inputs.
        TrySetData<ModelLayer>(DA, outputs[iOutput++].Param.Name, () => !valid ? null : element);

        // These outputs read from element even when the Layer output is withheld, so the property
        // values still flow out.
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.Name);

        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.Hidden);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.Locked);

        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.DisplayColor);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.Material);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.Linetype);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.DraftingColor);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.LineWeight);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => element.SectionStyle);
      }
      #endregion
    }
    #endregion
  }
}
