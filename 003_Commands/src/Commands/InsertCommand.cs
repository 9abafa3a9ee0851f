/*
 * Inserts a file or a block into a model through one helper. The helper builds an
 * InsertCommandViewModel, can show the insert and block-attribute dialogs, and passes the
 * resulting arguments to the native insert command. The visible Insert command, the hidden
 * InsertFile and InsertBlock commands and a native file-drop callback all reach that helper
 * through the static g_the_insert_command instance, so an InsertCommand must have been constructed
 * first. Two more callbacks let native code read or write block attribute values through string
 * arrays. Choices from each run are stored, and GetDefaults reads the saved ones back as defaults
 * for the next run.
 */
using System;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Rhino.UI.Forms;
using System.Reflection;
using Commands.ViewModels;
using Rhino.UI.Controls;
using Commands.UI;
using Rhino.UI.ViewModels;
using Commands.Commands.Insert;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class InsertFileSecretCommand : Command
  {
    public override string EnglishName => "InsertFile";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return InsertCommand.InsertFileCommand(doc, mode);
    }
  }

  [CommandStyle(Style.Hidden)]
  public class InsertBlockSecretCommand : Command
  {
    public override string EnglishName => "InsertBlock";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (doc == null)
        return Result.Failure;
      var blockName = string.Empty;
      var assembly = GetType().Assembly;
      var rc = RhinoGet.GetString(Localization.LocalizeString("Block to insert", assembly, 924), false, ref blockName);
      if (rc != Result.Success)
        return rc;
      // An empty or whitespace-only name counts as Failure, not Cancel, so the command ends
      // without inserting anything.
      if (string.IsNullOrWhiteSpace(blockName))
        return Result.Failure;
      return InsertCommand.InsertBlockCommand(doc, blockName);
    }
  }

  public class InsertCommand : Command
  {
    /// <summary>
    /// The constructor sets this, and every static entry point below calls RunCommandHelper on this
    /// instance.
    /// </summary>
    static InsertCommand g_the_insert_command;

    public InsertCommand()
    {
      g_the_insert_command = this;
    }

    internal delegate int DropFileOnRhinoCallback(uint documentId, IntPtr constPointerFileName);
    readonly static InsertInstanceCommandOptions g_default_command_options = new InsertInstanceCommandOptions();
    /// <summary>
    /// A static field keeps the delegate instance reachable for the lifetime of the process.
    /// </summary>
    internal static DropFileOnRhinoCallback DropFileOnRhino = OnDropFileOnRhino;
    [MonoPInvokeCallback(typeof(DropFileOnRhinoCallback))]
    protected static int OnDropFileOnRhino(uint documentId, IntPtr constPointerFileName)
    {
      // Without a constructed command instance there is no helper to run, so the drop is refused
      // as Failure.
      if (g_the_insert_command == null)
        return (int)Result.Failure;
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentId);
      if (doc == null)
        return (int)Result.Failure;
      
      // Drops pass dropping=true, and that flag only changes the caption of the warning shown for
      // inserting a model into itself.
      return (int)PrivateInsertFile(doc, StringHolder.GetString(constPointerFileName), true);
    }

    internal delegate int GetBlockAttributeValuesCallback(int mode, uint documentId, int defintionIndex, IntPtr pointerToWstringClassArray);

    internal static InsertCommand.GetBlockAttributeValuesCallback GetBlockAttributeValues = OnGetBlockAttributeValuesCallback;
    [MonoPInvokeCallback(typeof(GetBlockAttributeValuesCallback))]
    protected static int OnGetBlockAttributeValuesCallback(int mode, uint documentId, int defintionIndex, IntPtr pointerToWstringClassArray)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentId);
      if (doc == null || defintionIndex < 0 || defintionIndex >= doc.InstanceDefinitions.Count)
        return (int)Result.Failure;

      var idef = doc.InstanceDefinitions[defintionIndex];
      // The mode > 0 test is passed as a bool. Nothing means there are no values to report and
      // counts as Success with the array left as it is. Success appends each value, with nulls
      // written as empty strings. Any other result is returned as its integer.
      var rc = BlockAttributesPanel.GetAttributeValues(mode > 0, idef, out var attributes);
      switch (rc)
      {
      case Result.Nothing: return (int)Result.Success;
      case Result.Success:
        foreach (var attribute in attributes)
          UnsafeNativeMethods.ON_StringArray_Append(pointerToWstringClassArray, attribute ?? string.Empty);
        return (int)Result.Success;
      }
      return (int)rc;
    }

    internal delegate int SetBlockAttributeValuesCallback(uint documentId, Guid instanceObjectId, IntPtr pointerToWstringClassArray);

    internal static InsertCommand.SetBlockAttributeValuesCallback SetBlockAttributeValues = OnSetBlockAttributeValuesCallback;
    [MonoPInvokeCallback(typeof(SetBlockAttributeValuesCallback))]
    protected static int OnSetBlockAttributeValuesCallback(uint documentId, Guid instanceObjectId, IntPtr pointerToWstringClassArray)
    {
      var instanceObject = RhinoDoc.FromRuntimeSerialNumber(documentId)?.Objects.Find(instanceObjectId) as InstanceObject;
      if (instanceObject == null)
        return (int)Result.Failure;

      TextFields.InstanceAttributeField[] definitionAttributes = TextFields.GetInstanceAttributeFields(instanceObject.InstanceDefinition);
      var defAttribCount = definitionAttributes.Length;
      if (defAttribCount < 1)
        return (int)Result.Nothing; // no attributes for this instance definition
      // Values pair with definition fields by position, so the array must hold exactly one string
      // per field; with three fields and two strings the call fails and changes nothing.
      if (UnsafeNativeMethods.ON_StringArray_Count(pointerToWstringClassArray) != defAttribCount)
        return (int)Result.Failure;

      using (var str = new StringHolder())
      {
        for (int i = 0; i < defAttribCount; i++)
        {
          UnsafeNativeMethods.ON_StringArray_Get(pointerToWstringClassArray, i, str.NonConstPointer());
          var attrValue = str.ToString();

          // Each value gets its own ModifyAttributes call on a fresh duplicate of the attributes.
          // An empty value is stored as CommonObject.EmptyUserString rather than as an empty
          // string.
          ObjectAttributes atts = instanceObject.Attributes.Duplicate();
          atts.SetUserString(definitionAttributes[i].Key, string.IsNullOrEmpty(attrValue) ? CommonObject.EmptyUserString : attrValue);
          instanceObject.Document.Objects.ModifyAttributes(instanceObject, atts, true);
        }
      }
      return (int)Result.Success;
    }

    internal static Result InsertFileCommand(RhinoDoc doc, RunMode mode)
    {
      if (doc == null)
        return Result.Failure;

      string filename = "";
      // Scripted runs read the file name from the command line instead of opening a file chooser.
      if (mode == RunMode.Scripted)
        filename = RhinoGet.GetFileNameScripted(GetFileNameMode.OpenForInsert, string.Empty);
      else
        filename = RhinoGet.GetFileName(GetFileNameMode.OpenForInsert, "", Localization.LocalizeString("Select File to Insert", Assembly, 1582), RhinoEtoApp.MainWindow);
      // A blank name means the chooser was dismissed, so the result is Cancel rather than Failure.
      if (!string.IsNullOrWhiteSpace(filename))
        return PrivateInsertFile(doc, filename, false);
      return Result.Cancel;
    }

    internal static Result InsertBlockCommand(RhinoDoc doc, string blockName)
    {
      if (doc == null)
        return Result.Failure;
      var idef = doc.InstanceDefinitions.Find(blockName);
      if (idef == null)
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Unable to insert block {0}, it does not exist in the current model", Assembly, 1583), blockName));
        return Result.Failure;
      }
      // The found definition's name and id go into the static defaults before the run, and that
      // run is always interactive.
      IntsertCommandDefaults.BlockName = idef.Name;
      IntsertCommandDefaults.BlockId = idef.Id;
      return g_the_insert_command.RunCommandHelper(doc, RunMode.Interactive, null);
    }

    static Assembly Assembly => typeof(InsertCommand).Assembly;

    static Result PrivateInsertFile(RhinoDoc doc, string fileName, bool dropping)
    {
      try
      {
      if (doc == null)
        return Result.Failure;
      // A blank or nonexistent path fails before any dialog appears.
      if (string.IsNullOrWhiteSpace(fileName) || !File.Exists(fileName))
        return Result.Failure;

      // Letter case is ignored here, so a path that differs from the open model's path only in
      // case is still refused.
      if (string.Compare(doc.Path, fileName, StringComparison.InvariantCultureIgnoreCase) == 0)
      {
          Dialogs.ShowMessage(
            Localization.LocalizeString("You can not insert a model into itself", Assembly, 1),
            dropping ? Localization.LocalizeString("Dropping File For Open Error", Assembly, 2) : Localization.LocalizeString("File Insert Error", Assembly, 1584),
            ShowMessageButton.OK,
            ShowMessageIcon.Warning
          );
        return Result.Failure;
      }

      // The name is passed as fileDroppedOnRhino, so a file chosen through InsertFile takes the
      // same dropped-file path as a real drop.
      return g_the_insert_command.RunCommandHelper(doc, RunMode.Interactive, fileName);
      }
      catch (Exception e)
      {
        // Any exception is reported and turned into Failure instead of reaching the native caller.
        HostUtils.ExceptionReport(e);
      }
      return Result.Failure;
    }

    public override string EnglishName => LOC.COMMANDNAME("Insert");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return RunCommandHelper(doc, mode, null);
    }

    Result RunCommandHelper(RhinoDoc doc, RunMode mode, string fileDroppedOnRhino)
    {
      var defaults = GetDefaults();

      // g_default_command_options is shared across runs. The drop flag is reset on every run, but
      // SourceArchive is only overwritten when a file name is given.
      var dropfiledonRhino = !string.IsNullOrWhiteSpace(fileDroppedOnRhino);
      g_default_command_options.DroppingFileOnRhino = dropfiledonRhino;
      if (dropfiledonRhino)
        g_default_command_options.SourceArchive = fileDroppedOnRhino;

      var insert_model = new InsertCommandViewModel(doc, g_default_command_options, defaults, dropfiledonRhino);
      // These per-run fields are cleared on the view model's options, and the archive is kept only
      // for a file-driven run.
      insert_model.CommandOptions.BlockDescription = null;
      insert_model.CommandOptions.UrlDescription = null;
      insert_model.CommandOptions.Url = null;
      insert_model.CommandOptions.SourceArchive = dropfiledonRhino ? g_default_command_options.SourceArchive : null;
      // Non-interactive runs skip every dialog and use the view model's defaults as they are.
      var rc = mode == RunMode.Interactive ? RunInteractive(insert_model) : Result.Success;
      if (rc == Result.Success)
      {
        // The arguments are disposed after both the native run and SetDefaults have used them, and
        // SetDefaults runs whatever the native result was.
        using (var args = insert_model.ToInsertCommandArguments())
        {
          rc = RunRhinoInsertCommand(args, mode == RunMode.Interactive);
          SetDefaults(args);
        }
      }

      return rc;
    }

    Result RunInteractive(InsertCommandViewModel model)
    {
      if (model.DroppingFileOnRhino)
      {
        // DoFileDropped returns the settings chosen for the dropped file, or null, which cancels
        // the whole insert. The chosen values are copied onto the model before the main dialog
        // opens.
        var result = model.DoFileDropped(model.SourceArchive);
        if (result == null)
          return Result.Cancel;
        model.Url = result.Url;
        model.UrlDescription = result.UrlDescription;
        model.BlockName = result.BlockName;
        model.BlockDescription = result.BlockDescription;
        model.UpdateType = result.UpdateType;
        model.LayerStyle = result.LayerStyle;
        model.SkipNestedLinkedDefinitions = result.SkipNestedLinkedDefinitions;
      }

      var dlg = new CommandDialog()
      {
        Title = Localization.LocalizeString("Insert", 35),  // tag for legacy localization
        MinimumSize = new Eto.Drawing.Size(400, 475),
        Resizable = true,
        DataContext = model,
        Content = new InsertPanel(model.PreviewDisplayMode, model.PreviewProjection, model.Document.ModelDistanceDisplayPrecision),
      };

      var rc = dlg.ShowModal(RhinoEtoApp.MainWindow);
      // The attribute dialog only follows an accepted dialog in Block mode.
      if (rc != Result.Success || model.InsertAs != InsertCommandArguments.InsertAsMode.Block)
        return rc;

      return ShowBlockAttributeDialog(model, rc);
    }

    Result ShowBlockAttributeDialog(InsertCommandViewModel model, Result defaultResult)
    {
      var definition = model?.SelectedBlock?.InstanceDefinition;
      // The list is cleared first so that a run with no selected definition leaves no stale values
      // behind.
      model.AttributeValues.Clear();
      if (definition == null)
        return defaultResult;
      
      // Nothing keeps the caller's result and Success adds the entered values. Any other result,
      // such as Cancel, is returned and ends the run.
      var rc =  BlockAttributesPanel.ShowCommandDialog(definition, out var attribs);
      switch (rc)
      {
      case Result.Nothing:
        return defaultResult;
      case Result.Success:
        foreach (var attrib in attribs)
          model.AttributeValues.Add(attrib);
        return Result.Success;
      }
      return rc;
      
    }
    IntsertCommandDefaults GetDefaults()
    {
      var retval = new IntsertCommandDefaults();
      var insert_type = Settings.GetInteger("InsertAs", (int)retval.InsertAs);
      // Stored values outside the Block..Objects range are ignored and the constructor default is
      // kept.
      if (insert_type >= (int)InsertCommandArguments.InsertAsMode.Block && insert_type <= (int)InsertCommandArguments.InsertAsMode.Objects)
        retval.InsertAs = (InsertCommandArguments.InsertAsMode)insert_type;
      // Only stored values 0, 2 and 3 are accepted; any other value, such as 1, keeps the
      // constructor's Static.
      var update_type = Settings.GetInteger("UpdateType", (int)retval.UpdateType);
      switch (update_type)
      {
      case 0:
      case 2:
      case 3:
        retval.UpdateType = (InstanceDefinitionUpdateType)update_type;
        break;
      }
      var layer_style = Settings.GetInteger("LayerStyle", (int)retval.LayerStyle);
      // The accepted range is 0 through 2 inclusive, so a stored 5 leaves the constructor's None.
      if (layer_style >= 0 && layer_style <= 2)
        retval.LayerStyle = (InstanceDefinitionLayerStyle)layer_style;
      retval.SkipNestedLinkedDefinitions = Settings.GetBool("SkipNestedLinkedDefinitions", retval.SkipNestedLinkedDefinitions);
      return retval;
    }

    void SetDefaults(InsertCommandArguments defaults)
    {
      // InsertAs and the static block name and id are saved after every run. Update type and the
      // nested-link flag are saved only when a block is inserted from a source archive, and layer
      // style only when that block is also Linked.
      Settings.SetInteger("InsertAs", (int)defaults.InsertAs);
      IntsertCommandDefaults.BlockId = defaults.BlockId;
      IntsertCommandDefaults.BlockName = defaults.BlockName;
      if (defaults.InsertAs != InsertCommandArguments.InsertAsMode.Block || !defaults.InsertSourceArchive)
        return;
      Settings.SetInteger("UpdateType", (int)defaults.UpdateType);
      if (defaults.UpdateType == InstanceDefinitionUpdateType.Linked)
        Settings.SetInteger("LayerStyle", (int)defaults.LayerStyle);
      Settings.SetBool("SkipNestedLinkedDefinitions", defaults.SkipNestedLinkedDefinitions);
    }

    static Result RunRhinoInsertCommand(InsertCommandArguments args, bool interactive)
    {
      var rc = UnsafeNativeMethods.CRhinoInsertCommand_Run(args.NonConstPointer, interactive);
      // Native codes from Success through CancelModalDialog, plus ExitRhino, map straight to
      // Result; anything else, such as a negative code, becomes Failure.
      if ((rc >= (int)Result.Success && rc <= (int)Result.CancelModalDialog) || rc == (int)Result.ExitRhino)
        return (Result)rc;
      return Result.Failure;
    }
  }

  class IntsertCommandDefaults
  {
    /// <summary>
    /// The block name starts empty and the id starts as Guid.Empty until a run records a block.
    /// </summary>
    static IntsertCommandDefaults()
    {
      BlockName = string.Empty;
      BlockId = Guid.Empty;
    }
    /// <summary>
    /// These instance defaults apply wherever Settings holds no valid value: Block, Static, None
    /// and false.
    /// </summary>
    public IntsertCommandDefaults()
    {
      InsertAs = InsertCommandArguments.InsertAsMode.Block;
      UpdateType = InstanceDefinitionUpdateType.Static;
      LayerStyle = InstanceDefinitionLayerStyle.None;
      SkipNestedLinkedDefinitions = false;
    }
    public InsertCommandArguments.InsertAsMode InsertAs {get;set;}

    public InstanceDefinitionUpdateType UpdateType { get; set; }

    public InstanceDefinitionLayerStyle LayerStyle { get; set; }

    public bool SkipNestedLinkedDefinitions { get; set; }

    public static string BlockName { get; set; }

    public static Guid BlockId { get; set; }
  }
}
