/*
 * Writes a block definition's objects into a new Rhino *.3dm file. SolveInstance reads the inputs
 * by name and checks that the path ends in ".3dm". It exports only when the Export input is true,
 * or when that input has no value and the canvas button is pressed. An export builds a headless
 * Rhino document, copies notes, user text, units and tolerances from the hosting Rhino document,
 * bakes each object and saves. CustomAttributes supplies that button, and CreateAttributes must
 * install it because SolveInstance casts Attributes to it.
 */
using System;
using System.IO;
using System.Drawing;
using System.Collections.Generic;
using System.Collections.Concurrent;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Content
{
  public class Component_ExportInstanceDefinition : ZuiComponent
  {
    #region Params
    /// <summary>
    /// SolveInstance reads these in array order through an incrementing index, so reordering them
    /// changes which name each typed read uses.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelInstanceDefinition { Name = "Block Definition", NickName = "Bd", Description = "Block Definition" }),
      new ParamDefinition(new Param_FilePath { Name = "File Path", NickName = "F", Description = "Location to save the block definition as a Rhino (*.3dm) file.", FileFilter = "3dm files (*.3dm)|*.3dm" }),
      new ParamDefinition(new Param_Boolean { Name = "Overwrite", NickName = "O", Description = "Overwrite Existing File" }.SetDefaultValue(false), ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Export", NickName = "E", Description = "Export" }.SetDefaultValue(false), ParamRelevance.Secondary)
    };

    /// <summary>
    /// Written in array order through an incrementing index, like the inputs.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelInstanceDefinition { Name = "Block Definition", NickName = "Bd", Description = "Block Definition" }, ParamRelevance.Default),
      new ParamDefinition(new Param_String { Name = "File Path", NickName = "F", Description = "Target File Path" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Exported", NickName = "E", Description = "Exported" }, ParamRelevance.Primary),
    };
    #endregion
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{72030d3d-12fc-4f1f-8565-c924781eef67}");
    protected override Bitmap Icon => BitmapExtension.LoadSVG("ExportInstanceDefinition");

    public Component_ExportInstanceDefinition()
    : base("Export Model Block Definition", "Export Definition",
      "Export a block definition as a Rhino (*.3dm) file.",
      ModuleOptions.ComponentsCategory,
      ModuleOptions.ModelSubcategory)
    { }
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int inputIndex = 0; //0 (Block Definition)
      // If any input read fails, the solve ends without setting outputs.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelInstanceDefinition block))
        return;
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string path))
        return;
      // Overwrite and Export are nullable, so an unset value stays null rather than becoming
      // false.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? overwrite))
        return;
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? export))
        return;
      if (string.IsNullOrWhiteSpace(path))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not a valid file path.");
        return;
      }

      // The comparison is exact and case-sensitive: "a.3dm" passes, while "a.3DM" or "a" gives
      // null and an error.
      string filePath = Path.GetExtension(path) != ".3dm" ? null : path;
      if (filePath == null)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not the correct format.");
        return;
      }

      string exported = null; //Exported 3dm file
      // With no Export value, the button's Pressed state decides instead.
      export = export ?? (Attributes as CustomAttributes).Pressed;
      if (export == true)
      {
        var fileInfo = new FileInfo(filePath);
        // Without Overwrite an existing file only raises a warning; nothing is written and
        // exported stays null.
        if (overwrite != true && fileInfo.Exists)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{path}' already exists");
        }
        else if (fileInfo.Exists && fileInfo.IsReadOnly)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {path} is marked a read-only.");
        }
        else
        {
          // The headless document is created without a template and is disposed after saving.
          using (var doc = Rhino.RhinoDoc.CreateHeadless(null))
          {
            doc.Notes = block.Notes;
            doc.SetUserStrings(block.UserText);

            var ghDocument = OnPingDocument();
            var rhinoDocument = ghDocument?.RhinoDocument;
            // Units are copied for both model and page space, even when no hosting Rhino document
            // was found.
            ModelUnitSystem.Copy(rhinoDocument, doc, Rhino.DocObjects.ActiveSpace.ModelSpace);
            ModelUnitSystem.Copy(rhinoDocument, doc, Rhino.DocObjects.ActiveSpace.PageSpace);

            // Without a hosting document, the headless document keeps its own tolerances and
            // precisions.
            if (rhinoDocument != null)
            {
              doc.ModelAbsoluteTolerance = rhinoDocument.ModelAbsoluteTolerance;
              doc.ModelRelativeTolerance = rhinoDocument.ModelRelativeTolerance;
              doc.ModelAngleToleranceRadians = rhinoDocument.ModelAngleToleranceRadians;
              doc.ModelDistanceDisplayPrecision = rhinoDocument.ModelDistanceDisplayPrecision;

              doc.PageAbsoluteTolerance = rhinoDocument.PageAbsoluteTolerance;
              doc.PageRelativeTolerance = rhinoDocument.PageRelativeTolerance;
              doc.PageAngleToleranceRadians = rhinoDocument.PageAngleToleranceRadians;
              doc.PageDistanceDisplayPrecision = rhinoDocument.PageDistanceDisplayPrecision;
            }

            //Add objects to document
            var data = new List<IGH_BakeAwareData>(block.Objects);

            for (int i = 0; i < data.Count; i++)
            {
              // A bake failure only warns, so the file can still be saved with some objects
              // missing.
              if (!data[i].BakeGeometry(doc, null, out var _))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Failed to bake '{data[i]}'.");
            }

            //Save
            if(!doc.SaveAs(filePath))
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' could not be saved.");
            else
              exported = filePath;
          }
        }
      }
      else if (File.Exists(filePath))
        exported = filePath;

      // When not exporting, an existing file at the path still counts as exported for the block
      // and path outputs.
      int outputIndex = 0; //0 (Block Definition)
      // The block passes through only when exported is set; otherwise this output gets null.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported == null ? null : block);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported);
      // True only for a file saved in this solve: a pre-existing file with Export false gives
      // false.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported != null && export == true);
    }

    class CustomAttributes : ExpireButtonAttributes
    {
      public CustomAttributes(ZuiComponent owner) : base(owner) { }
      protected override string DisplayText => "Export";
      /// <summary>
      /// The button appears only when no input named "Export" exists.
      /// </summary>
      protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;
    }

    public override void CreateAttributes() => m_attributes = new CustomAttributes(this);
  }
}
