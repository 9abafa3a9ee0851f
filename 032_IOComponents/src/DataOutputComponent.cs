using System;
using System.Linq;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;

namespace IOComponents
{
  /// <summary>
  /// The Data Output component is a variable input component of type Param_GenericObject.
  /// </summary>
  public sealed class DataOutputComponent : GH_Component, IGH_VariableParameterComponent
  {
    const string IoDestinationKey = "Destination";
    const string IoRelativePathKey = "RelativePath";

    /// <summary>
    /// Component guid.
    /// </summary>
    public static readonly Guid _outputId = new Guid("{DCD23728-8E0E-4241-94B3-7CC3985031DD}");

    public DataOutputComponent()
      : base("Data Output", "Output", "Write a bunch of data to a file.", "Params", "Util")
    {
      UpdateMessage();
      Params.ParameterChanged += NickNameChangedHandler;
    }

    /// <summary>
    /// Renaming an input changes the name written to the file, so the solution is recomputed.
    /// </summary>
    void NickNameChangedHandler(object sender, GH_ParamServerEventArgs e)
    {
      if (e.OriginalArguments.Type != GH_ObjectEventType.NickName)
        return;
      ExpireSolution(true);
    }

    /// <summary>
    /// Registers all the input parameters for this component.
    /// </summary>
    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      // Starts with one unnamed input. VariableParameterMaintenance gives it a letter nickname.
      pManager.AddGenericParameter(string.Empty, string.Empty, string.Empty, GH_ParamAccess.tree);
    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      // No output
    }

    /// <summary>
    /// Provides an Icon for every component that will be visible in the User Interface.
    /// </summary>
    protected override System.Drawing.Bitmap Icon => Resources.OutputData_24x24;

    /// <summary>
    /// Gets the unique ID for this component. Do not change this ID after release.
    /// </summary>
    public override Guid ComponentGuid => _outputId;

    /// <summary>
    /// The exposure of the component determines in what panels the component is shown.
    /// This component sits in the tertiary panel and is hidden.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.hidden;

    protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
    {
      // The item is checked only once a destination is set.
      var button = Menu_AppendItem(menu, IoDestinationKey, DestinationClicked, null, true, !string.IsNullOrEmpty(Destination));
      if (string.IsNullOrEmpty(Destination))
        button.ToolTipText = "Specify a file destination";
      else
        button.ToolTipText = "Modify the destination: " + Destination;
    }

    void DestinationClicked(object sender, EventArgs eventArgs)
    {
      var savedialog = new Rhino.UI.Internal.FileDialogs.SaveFileDialog
      {
        DefaultExt = "ghdata",
        FileName = Destination,
        Title = "Pick a location for data streaming",
        Filter = "Grasshopper data (*.ghdata)|*.ghdata",
      };

      if (!savedialog.ShowSaveDialog())
        return;
      var path = savedialog.FileName;
      // Picking the path that is already set records no undo entry and does not recompute.
      if (string.Equals(Destination, path))
        return;
      // Undo is recorded before Destination changes, so the old path can be restored.
      RecordUndoEvent("Destination change");
      Destination = path;
      UpdateMessage();
      ExpireSolution(true);
    }

    public string Destination { get; set; }

    /// <summary>
    /// This is the method that actually does the work.
    /// </summary>
    /// <param name="access"> 
    /// The DA object is used to retrieve from inputs and store in outputs.
    /// </param>
    protected override void SolveInstance(IGH_DataAccess access)
    {
      // Without a destination nothing is written, and the component stops with a warning.
      if (string.IsNullOrWhiteSpace(Destination))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No destination file has been specified.");
        return;
      }
      // Create the object that will bundle all data.
      dynamic interop = Grasshopper.Instances.Interop();
      var message = string.Empty;
      byte[] data = null;
      try
      {
        var names = new String[Params.Input.Count];
        var trees = new GH_Structure<IGH_Goo>[Params.Input.Count];
        for (int i = 0; i < Params.Input.Count; i++)
        {
          // Inputs whose nickname is blank are skipped. Their slots in names and trees stay null
          // and are still passed along at their index.
          if (string.IsNullOrWhiteSpace(Params.Input[i].NickName))
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Parameters without a name will not be included.");
          else
          {
            access.GetDataTree(i, out GH_Structure<IGH_Goo> i_tree);
            names[i] = Params.Input[i].NickName;
            trees[i] = i_tree;
          }
        }

        // The file is written only when bundling reports success. A message that comes back is
        // shown as an error either way.
        bool bundled = interop.TreesToDataFile(InstanceGuid, names, trees, out data, out message);
        if (!string.IsNullOrWhiteSpace(message))
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, message);
        if (bundled)
          System.IO.File.WriteAllBytes(Destination, data);
      }
      catch (Exception e)
      {
        // Any failure, including the file write, turns into a runtime error message instead of
        // being thrown.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
      }
    }

    public bool CanInsertParameter(GH_ParameterSide side, int index)
    {
      return side == GH_ParameterSide.Input;
    }

    public bool CanRemoveParameter(GH_ParameterSide side, int index)
    {
      return side == GH_ParameterSide.Input;
    }

    public IGH_Param CreateParameter(GH_ParameterSide side, int index)
    {
      return new Param_GenericObject { NickName = string.Empty };
    }

    public bool DestroyParameter(GH_ParameterSide side, int index)
    {
      return true;
    }

    /// <summary>
    /// Every input is reset to an optional tree-access generic parameter. Empty nicknames get a
    /// unique letter from A to Z among the inputs.
    /// </summary>
    public void VariableParameterMaintenance()
    {
      for (int i = 0; i < Params.Input.Count; i++)
      {
        var param = Params.Input[i];
        param.Name = "Data Input";
        param.Description = "Data to include in the file.";
        param.Optional = true;
        param.Access = GH_ParamAccess.tree;
        if (string.IsNullOrEmpty(param.NickName))
          param.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Params.Input);
      }
    }

    void UpdateMessage()
    {
      // With no path, the component label shows "No file". Otherwise it shows the file name
      // without its extension.
      if (string.IsNullOrEmpty(Destination))
      {
        Message = "No file";
        return;
      }
      var name = System.IO.Path.GetFileNameWithoutExtension(Destination);
      Message = name;
    }

    public override bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      // The absolute path is always stored. A relative form is added only for a non-blank path,
      // and a path that cannot be stored that way is reported to the command line instead.
      writer.SetString(IoDestinationKey, Destination);
      try
      {
        if (!string.IsNullOrWhiteSpace(Destination))
          writer.SetPath(IoRelativePathKey, Destination, writer.ArchiveLocation);
      }
      catch
      {
        Rhino.RhinoApp.WriteLine("Data Output destination is not a valid file path: " + Destination);
      }
      // Base data is written last, after the destination entries.
      return base.Write(writer);
    }

    public override bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      // The relative-path entry is read in preference to the plain string. With a single result,
      // that value is used; otherwise the second entry is taken.
      if (reader.ItemExists(IoRelativePathKey))
      {
        var path = reader.GetPath(IoRelativePathKey, reader.ArchiveLocation);
        if (path.Length == 1)
          Destination = path[0];
        else
          Destination = path[1];
      }
      else
        Destination = reader.GetString(IoDestinationKey);
      // The label is refreshed because Destination was set directly and not through the menu.
      UpdateMessage();
      return base.Read(reader);
    }
  }
}
