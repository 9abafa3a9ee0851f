// Stand-in for the host's handle on one loaded toolbar file, and its file-level actions: open (link) a file, write it,
// show one of its toolbars.
using System;
using System.Collections.Generic;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanels
{
  public class ToolBarFileController
  {
    static readonly Dictionary<Guid, TabPanelCollection> s_containers = new Dictionary<Guid, TabPanelCollection>();

    public ToolBarFileController(RuiFile file) { File = file; }
    public RuiFile File { get; }
    /// <summary>The file's icon table: each button's icon under the button's id.</summary>
    public ToolBarFileIcons Icons => new ToolBarFileIcons(File);

    /// <summary>A controller for each loaded toolbar file.</summary>
    public static ToolBarFileController[] GetControllerList()
    {
      var files = new List<ToolBarFileController>();
      foreach (var file in RuiCache.GlobalInstance.Files)
        files.Add(new ToolBarFileController(file));
      return files.ToArray();
    }

    /// <summary>Writes the file's content to the path; throws when it can't.</summary>
    public void WriteRui(string fileName) { new RuiFileSerializer(File).Write(fileName); }

    public override string ToString() { return File.ToString(); }

    /// <summary>Shows the toolbar in a container of its own, for the document; null when no loaded file holds it.</summary>
    public static TabPanelCollection ShowToolBar(RhinoDoc doc, Guid fileId, Guid toolBarId)
    {
      if (doc == null || !RuiCache.GlobalInstance.TryGetRuiFile(fileId, out var file))
        return null;
      var toolbar = file.Toolbars.Find(t => t.Id == toolBarId);
      if (toolbar == null || !UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out var instance))
        return null;
      var controller = new ToolBarController(file, toolbar);
      if (!s_containers.TryGetValue(toolBarId, out var container))
        s_containers[toolBarId] = container = new TabPanelCollection(toolBarId, toolbar.Name.GetText());
      if (!instance.ShownToolBars.Exists(t => t.Id == toolBarId))
        instance.ShownToolBars.Add(controller);
      instance.History.Add("Show toolbar '" + controller.NameWithAlias + "'");
      return container;
    }

    /// <summary>Asks for a toolbar file to open.</summary>
    public static Eto.Forms.DialogResult GetRuiOpenFileName(out string fileName)
    {
      var dialog = new Eto.Forms.OpenFileDialog { Title = "Open Toolbar File" };
      dialog.Filters.Add(new Eto.Forms.FileFilter("RUI files", "*.rui"));
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);
      fileName = result == Eto.Forms.DialogResult.Ok ? dialog.FileName : null;
      return result;
    }

    /// <summary>Reads the file and adds it to the loaded files; null when it can't be read or is loaded already.</summary>
    public static RuiFile LinkToFile(string fileName)
    {
      var result = AssembledSerialization.TryDeserialize(fileName, out var file);
      if (!result.IsSuccess)
      {
        foreach (var message in result.Messages)
          RhinoApp.WriteLine(message);
        return null;
      }
      return RuiCache.GlobalInstance.TryAddRuiFile(file) ? file : null;
    }
  }
}
