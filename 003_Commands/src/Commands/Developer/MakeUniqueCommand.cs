/*
 * Turns selected block instances into instances of new, separately named copies of their
 * definitions. Selected instances are grouped by definition index. The groups, the captured object
 * arrays and the names list all stay aligned by that group order. With several definitions, names
 * are generated by appending a localized copy suffix. With one definition, the name comes from a
 * dialog when the run is interactive, or from a typed string otherwise. Each new definition is
 * added at the origin with the captured geometry and attributes, and every instance in the
 * matching group is repointed to it. The nested view model and panel back the dialog and share the
 * name through the text box change handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer
{
  public class MakeUniqueCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("CreateUniqueBlock");

    /// <summary>
    /// Appends the suffix until the name matches neither an existing definition nor a name already
    /// chosen in this run, compared case-insensitively. For example, if "Door copy" exists, "Door"
    /// yields "Door copy copy".
    /// </summary>
    static string UniqueCopyName(Rhino.RhinoDoc doc, string name, IEnumerable<string> pickedNames)
    {
      var copyString = Localization.LocalizeString(" copy", 2010);
      var newname = name + copyString;
      while (doc.InstanceDefinitions.Find(newname) != null || pickedNames.Contains(newname, StringComparer.OrdinalIgnoreCase))
      {
        newname += copyString;
      }
      return newname;
    }

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select block instances", 2013));
      go.GeometryFilter = ObjectType.InstanceReference;
      go.ReferenceObjectSelect = false;
      go.EnablePreSelect(true, false);
      go.AcceptNothing(false);

      // Any result other than a picked object, including cancel, ends the command as cancelled.
      if (GetResult.Object != go.GetMultiple(1, 0))
        return Result.Cancel;

      if (go.ObjectCount <= 0)
        return Result.Failure;

      List<InstanceObject> instances = go.Objects().Select(o => o.Object() as InstanceObject).ToList();
      // A reference that is not an instance object fails the whole command before anything
      // changes.
      if (instances.Contains(null))
        return Result.Failure;

      // Grouping by definition index gives instances that share a definition one common new
      // definition instead of one each.
      var groupedInstances = instances.GroupBy(o => o.InstanceDefinition.Index).ToList();
      List<InstanceDefinition> insDefs = groupedInstances.Select(g => g.First().InstanceDefinition).ToList();

      List<RhinoObject[]> uniqueIdefInstancedObjs = new List<RhinoObject[]>();
      foreach (InstanceDefinition idef in insDefs)
      {
        RhinoObject[] objects = idef.GetObjects();
        // An empty definition aborts the command before any new definition is created.
        if (objects.Length == 0)
          return Result.Failure;

        uniqueIdefInstancedObjs.Add(objects);
      }

      List<string> names = new List<string>();
      if (insDefs.Count > 1)
      {
        // Passing names lets each generated name avoid the names picked earlier in this loop. None
        // of those names exist in the document yet.
        foreach (InstanceDefinition idef in insDefs)
          names.Add(UniqueCopyName(doc, idef.Name, names));
      }
      else if (mode == RunMode.Interactive)
      {
        // Interactive, get name using a dialog
        var viewmodel = new BlockDefinitionViewModel(doc, insDefs[0]);
        var panel = new BlockDefinitionNamePanel(viewmodel);
        var dlg = new CommandDialog
        {
          Title = Localization.LocalizeString("Create Unique Block", 282),
          Content = panel,
          Result = Result.Nothing,
          DataContext = viewmodel,
        };
        // Only a Success result continues; any other dialog result cancels the command.
        if (dlg.ShowModal(RhinoEtoApp.MainWindow) != Result.Success)
          return Result.Cancel;

        names.Add(panel.Name);
      }
      else
      {
        Rhino.Input.Custom.GetString gs = new Rhino.Input.Custom.GetString();
        gs.SetCommandPrompt(Localization.LocalizeString("Enter new name for block definition", 2122));
        gs.AcceptNothing(true);
        if (Rhino.Input.GetResult.String != gs.Get())
          return Result.Cancel;

        string newname = gs.StringResult();
        if (string.IsNullOrEmpty(newname))
          return Result.Failure;

        // Unlike the generated names, a typed name that clashes with an existing definition fails
        // instead of being suffixed.
        if (doc.InstanceDefinitions.Find(newname) != null)
        {
          RhinoApp.WriteLine(Localization.LocalizeString("Invalid name. A block definition with that name already exists.", 2124));
          return Result.Failure;
        }

        names.Add(newname);
      }

      for (int i = 0; i < insDefs.Count; i++)
      {
        List<GeometryBase> geometry = uniqueIdefInstancedObjs[i].Select(o => o.Geometry).ToList();
        List<ObjectAttributes> attributes = uniqueIdefInstancedObjs[i].Select(o => o.Attributes).ToList();

        // The new definition has its base point at the origin and an empty description. A negative
        // index means the add failed, and that group's instances are left unchanged.
        int newidef = doc.InstanceDefinitions.Add(names[i], string.Empty, Point3d.Origin, geometry, attributes);
        if (newidef >= 0)
        {
          var id = doc.InstanceDefinitions[newidef];
          // Each instance in the matching group is switched to the new definition in place.
          foreach (var inst in groupedInstances[i])
            UnsafeNativeMethods.RhinoObjectManager_Helper_SetInstanceDefinition(doc.RuntimeSerialNumber, inst.Id, id.Id);
        }
      }

      doc.Views.Redraw();
      return Result.Success;
    }

    class BlockDefinitionViewModel : ViewModel
    {
      RhinoDoc m_doc;

      public BlockDefinitionViewModel(RhinoDoc doc, InstanceDefinition blockDefinition)
      {
        m_doc = doc;
        // Starts from a suffixed default name that does not clash with any existing definition.
        BlockDefinitionName = UniqueCopyName(doc, blockDefinition.Name, Array.Empty<string>());
      }

      /// <summary>
      /// Shows a message and keeps the dialog open while the current name matches an existing
      /// definition.
      /// </summary>
      public override bool OkToClose(object parent)
      {
        if (m_doc.InstanceDefinitions.Find(BlockDefinitionName) != null)
        {
          Eto.Forms.MessageBox.Show(Localization.LocalizeString("Invalid name. A block definition with that name already exists.", 2011));
          return false;
        }
        return base.OkToClose(parent);
      }

      public string BlockDefinitionName { get; set; }
    }

    class BlockDefinitionNamePanel : Eto.Forms.Panel
    {
      Eto.Forms.TextBox m_textBox = new Eto.Forms.TextBox();
      public BlockDefinitionNamePanel(BlockDefinitionViewModel vm)
      {
        DataContext = vm;
        m_textBox.Width = 220;

        Content = new Eto.Forms.TableLayout
        {
          Padding = new Eto.Drawing.Padding(0, 0, 0, 2 * RhinoLayout.Spacing(RhinoLayout.SpacingType.Large).Height),
          Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Large),
          Rows =
          {
            new Eto.Forms.TableRow(
              new Eto.Forms.TableCell(new Eto.Forms.Label{ Text = Localization.LocalizeString("Name", 243), VerticalAlignment = Eto.Forms.VerticalAlignment.Top }),
              new Eto.Forms.TableCell(m_textBox, true)
            ),
          }
        };

        m_textBox.Text = vm.BlockDefinitionName;
        // Keeps the view model name in step with each edit, so OkToClose checks the text the user
        // typed.
        m_textBox.TextChanged += (sender, e) => { vm.BlockDefinitionName = m_textBox.Text; };
      }

      public string Name => m_textBox.Text;
    }
  }
}
